Option Strict Off
Option Explicit On
Module AdminCheck
    Public Function IsAdministrator() As Boolean
        ' Only Win8 support to "builtin\administrators". Few Win7
        ' users have reported that "builtin\administrators" returns a FALSE.
        ' Thus bypassing this check on WinXP systems.

        '   Get the Windows account
        Dim AdminIdent As System.Security.Principal.WindowsIdentity
        Dim IsAdmin As Boolean = False

        ' When OSVersion.getVersion returns 1, the role check is skipped and True is returned.
        If OSVersion.getVersion() = 1 Then
            '   Windows XP
            IsAdmin = True
        Else
            '   Windows 7
            AdminIdent = System.Security.Principal.WindowsIdentity.GetCurrent()
            '   Get the Windows Principal to check if the current account is an Administrator
            Dim AdminPrin As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(AdminIdent)
            ' IsInRole checks the current process token, so a non-elevated administrator process
            ' under UAC gets False. The role goes by its SID, whatever the group's local name.
            Return AdminPrin.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        End If

        Return IsAdmin

    End Function
End Module
