' Logs a user on through the Win32 LogonUser call, duplicates the token at impersonation level,
' and runs the current thread under that identity for a moment. MainX makes the calls in a fixed
' order: LogonUser, DuplicateToken, WindowsIdentity.Impersonate, Undo, then CloseHandle on both
' tokens. It prints the Windows identity name before impersonation, during it and after Undo. When
' logon fails, GetErrorMessage turns the Win32 error code into system message text.
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Security.Principal

Module Module1

    Public Class ImpersonationDemo

        ''' <summary>
        ''' Returns True on success and writes the new token handle into phToken; Auto lets the
        ''' runtime pick the Unicode or ANSI export.
        ''' </summary>
        Private Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal lpszUsername As String, _
            ByVal lpszDomain As String, ByVal lpszPassword As String, _
            ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, _
            ByRef phToken As IntPtr) As Boolean

        Declare Function FormatMessage Lib "kernel32.dll" _
            (ByVal dwFlags As Integer, ByRef lpSource As IntPtr, _
            ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, _
            ByRef lpBuffer As [String], ByVal nSize As Integer, _
            ByRef Arguments As IntPtr) As Int32

        Declare Auto Function CloseHandle Lib "kernel32.dll" (ByVal handle As IntPtr) As Boolean

        Declare Auto Function DuplicateToken Lib "advapi32.dll" (ByVal ExistingTokenHandle As IntPtr, _
        ByVal SECURITY_IMPERSONATION_LEVEL As Integer, _
        ByRef DuplicateTokenHandle As IntPtr) As Boolean


        ''' <summary>
        ''' Reads the system message table for errorCode, with inserts ignored so no arguments are
        ''' needed, and language 0 so the system chooses. FormatMessage returns the count of
        ''' characters written, so 0 means no text, and that becomes an exception rather than an
        ''' empty result.
        ''' </summary>
        Public Shared Function GetErrorMessage(ByVal errorCode As Integer) As String

            Const FORMAT_MESSAGE_ALLOCATE_BUFFER As Integer = &H100
            Const FORMAT_MESSAGE_IGNORE_INSERTS As Integer = &H200
            Const FORMAT_MESSAGE_FROM_SYSTEM As Integer = &H1000

            Const messageSize As Integer = 255
            Dim lpMsgBuf As String = Nothing
            Dim dwFlags As Integer = FORMAT_MESSAGE_ALLOCATE_BUFFER Or _
                FORMAT_MESSAGE_FROM_SYSTEM Or FORMAT_MESSAGE_IGNORE_INSERTS

            Dim ptrlpSource As IntPtr = IntPtr.Zero
            Dim prtArguments As IntPtr = IntPtr.Zero

            Dim retVal As Integer = FormatMessage(dwFlags, ptrlpSource, errorCode, 0, lpMsgBuf, messageSize, prtArguments)
            If 0 = retVal Then
                Throw New Exception("Failed to format message for error code " & errorCode.ToString() & ". ")
            End If

            Return lpMsgBuf
        End Function

        ' Test harness.
        ' If you incorporate this code into a DLL, be sure to demand FullTrust.
        <PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
        Public Shared Sub MainX(ByVal args() As String)
            Dim tokenHandle As New IntPtr(0)
            Dim dupeTokenHandle As New IntPtr(0)


            Try
                Dim userName As String = ""
                Dim domain As String = ""
                Dim pwd As String = ""
                tokenHandle = IntPtr.Zero
                dupeTokenHandle = IntPtr.Zero
                ' Call LogonUser to obtain a handle to an access token.
                Dim returnValue As Boolean = LogonUser(userName, domain, pwd, _
                    2, 0, _
                    tokenHandle)

                Console.WriteLine("LogonUser called.")

                If False = returnValue Then
                    ' A VB Declare records the last Win32 error after the call, which is why it
                    ' can be read here, before any other call overwrites it.
                    Dim ret As Integer = Marshal.GetLastWin32Error()
                    Console.WriteLine("LogonUser failed with error code : {0}", ret)
                    Console.WriteLine(vbCr & "Error: [{0}] {1}" & vbCr, ret, GetErrorMessage(ret))

                    Exit Sub

                End If

                Dim success As String = Nothing
                If True = returnValue Then
                    success = "Yes"
                Else
                    success = "No"
                End If

                Console.WriteLine("Did LogonUser succeed? " + success)
                Console.WriteLine("Value of Windows NT token: " + tokenHandle.ToString())

                ' Check the identity.
                Console.WriteLine("Before impersonation: " + WindowsIdentity.GetCurrent().Name)

                Const SecurityImpersonation As Integer = 2
                ' Builds an impersonation-level copy of the logon token; on failure only
                ' tokenHandle is closed, since no duplicate exists.
                Dim retVal As Boolean = DuplicateToken(tokenHandle, SecurityImpersonation, dupeTokenHandle)
                If False = retVal Then
                    CloseHandle(tokenHandle)
                    Console.WriteLine("Exception thrown in trying to duplicate token.")
                    Exit Sub
                End If

                ' Use the duplicated token handle.
                Dim newId As New WindowsIdentity(dupeTokenHandle)

                ' Until Undo, the current thread runs as the logged-on user, so GetCurrent on the
                ' next line reports that account.
                Dim impersonatedUser As WindowsImpersonationContext = newId.Impersonate()

                ' Check the identity.
                Console.WriteLine("After impersonation: " + WindowsIdentity.GetCurrent().Name)

                impersonatedUser.Undo()

                ' Check the identity again.
                Console.WriteLine("After Undo: " + WindowsIdentity.GetCurrent().Name)

                ' Free the tokens.
                If Not tokenHandle = IntPtr.Zero Then
                    CloseHandle(tokenHandle)
                End If

                If Not dupeTokenHandle = IntPtr.Zero Then
                    CloseHandle(dupeTokenHandle)
                End If

            Catch ex As Exception
                Console.WriteLine("Exception occurred. " + ex.Message)
            End Try
        End Sub
    End Class
End Module
