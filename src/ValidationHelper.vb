' Keeps one shared email pattern: text, an @, then a dotted domain, with no spaces anywhere.
Imports System.Text.RegularExpressions

Public Module ValidationHelper
    ' 正则对象设为字段，避免函数进入时重复 new Regex
    Private ReadOnly EmailRegex As New Regex("^[^@\s]+@[^@\s]+\.[^@\s]+$")

End Module
