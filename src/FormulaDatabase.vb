' Exposes the formula help list, building it through InitFormulas on the first read and reusing
' that list afterwards.
Partial Public Module FormulaDatabase
    ' ===== 公式数据库 =====
    Private _formulas As List(Of FormulaInfo)

    Public ReadOnly Property Formulas As List(Of FormulaInfo)
        Get
            If _formulas Is Nothing Then _formulas = InitFormulas()
            Return _formulas
        End Get
    End Property

    ''' <summary>
    ''' Builds the help list: a few everyday functions with their syntax and parameters.
    ''' </summary>
    Private Function InitFormulas() As List(Of FormulaInfo)
        Return New List(Of FormulaInfo) From {
            NewFormula("SUM", "数学", "求和", "=SUM(number1, [number2], ...)", "number1", "number2"),
            NewFormula("AVERAGE", "统计", "求平均值", "=AVERAGE(number1, [number2], ...)", "number1", "number2"),
            NewFormula("IF", "逻辑", "按条件返回不同的值", "=IF(logical_test, value_if_true, [value_if_false])", "logical_test", "value_if_true", "value_if_false"),
            NewFormula("VLOOKUP", "查找", "在首列查找并返回同行的值", "=VLOOKUP(lookup_value, table_array, col_index_num, [range_lookup])", "lookup_value", "table_array", "col_index_num", "range_lookup")
        }
    End Function

    Private Function NewFormula(name As String, category As String, description As String, syntax As String, ParamArray parameterNames As String()) As FormulaInfo
        Return New FormulaInfo With {
            .Name = name, .Category = category, .Description = description, .Syntax = syntax,
            .Parameters = parameterNames.Select(Function(n) New FormulaParameter With {.Name = n, .Optional = syntax.Contains("[" & n & "]")}).ToList()
        }
    End Function

End Module
