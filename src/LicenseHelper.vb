' Holds the registry key path and value names for the licence, machine code, first-run and
' registration dates. It also holds a salt constant and the seven-day trial length, which
' TrialDays makes public.
Imports System.Management
Imports Microsoft.Win32

Public Class LicenseHelper
    Private Const REGISTRY_PATH As String = "SOFTWARE\ExcelAIPlugin\License"
    Private Const REG_KEY_LICENSE As String = "LicenseCode"
    Private Const REG_KEY_REGISTERED As String = "IsRegistered"
    Private Const REG_KEY_MACHINE As String = "MachineCode"
    Private Const REG_KEY_FIRST_RUN As String = "FirstRunDate"
    Private Const REG_KEY_REG_DATE As String = "RegistrationDate"
    Private Const TRIAL_DAYS As Integer = 7

    Private Const SALT As String = "YOUR_LICENSE_SALT_HERE"

    Public Shared ReadOnly Property TrialDays As Integer
        Get
            Return TRIAL_DAYS
        End Get
    End Property


End Class
