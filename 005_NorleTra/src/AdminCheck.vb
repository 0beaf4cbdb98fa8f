Imports System
Imports System.Security.Principal

''' <summary>
''' Reports whether the process counts as administrator: true outright when getVersion() returns 1,
''' otherwise by asking Windows whether the current user holds the built-in Administrators role.
''' </summary>
Module AdminCheck
    Public Function IsAdministrator() As Boolean
        Dim ret As Boolean = False

        If getVersion() = 1 Then
            ret = True
        Else
            Dim wi As WindowsIdentity = WindowsIdentity.GetCurrent()
            Dim wp As WindowsPrincipal = New WindowsPrincipal(wi)

            'Windows 管理者かをチェック
            Return wp.IsInRole(WindowsBuiltInRole.Administrator)
        End If

        Return ret
    End Function
End Module
