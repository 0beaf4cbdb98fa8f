' Runs one update from an XML description. It reads an UpDateFile object, settles on a single
' target folder, stops the running processes, deletes the old files, copies the new ones and runs
' the follow-up files, in that order, and stops at the first step that blocks the run. Each
' failing step builds a message from the per-entry status codes in ChangeFiles, writes it through
' WriteLog_EU and copies the collected log into Execute_Update_Log before returning 1. XMLOutPutX
' and XMLInputX write and read the same XML format.
Imports System.Xml.Serialization
Imports System.IO


Imports AlnoNo.ProcessDEF
Imports AlnoNo.LocalDefine
Imports Microsoft.Win32

Imports AlnoNo.SystemInfoEnum
Imports Microsoft.VisualBasic.Devices

Public Class ModuleUpDate

    ''' <summary>
    ''' Assigned on every return path after the reset below, so the caller can read the reason
    ''' whatever the result.
    ''' </summary>
    Public Execute_Update_Log As String
    ''' <summary>
    ''' Assigned only when Execute_UpDate returns 0, so a failed run leaves the value from any
    ''' earlier call.
    ''' </summary>
    Public MySelfUpdatePath As String
    Public MySelfUpdateName As String

    ''' <summary>
    ''' Returns &amp;H1 on any failure and &amp;H0 only when every blocking step has passed.
    ''' </summary>
    Public Function Execute_UpDate(ByVal FileName As String, ByVal OpOption As String) As Integer

        Dim UpDateFileAp As New UpDateFile
        Dim ResString As String
        Dim Result As Integer

        UpDateFileAp.Execute_Update_Log = ""
        Execute_Update_Log = ""
        ' Preset to failure so each Exit Function below needs no assignment of its own.
        Execute_UpDate = &H1
        ' On success XMLInputX replaces UpDateFileAp through ByRef, so the log reset above only
        ' counts for the instance kept on codes 1 and 2, which is the one that logs those errors.
        Result = XMLInputX(UpDateFileAp, FileName)
        Select Case Result
            Case 0
            Case 1
                Call UpDateFileAp.WriteLog_EU("XML読込みに失敗しました。ファイルが存在するか確認して下さい:" & FileName)
                Execute_Update_Log = UpDateFileAp.Execute_Update_Log
                Exit Function
            Case 2
                Call UpDateFileAp.WriteLog_EU("XML複合化に失敗しました。XMLの内容を確認して下さい:" & FileName)
                Execute_Update_Log = UpDateFileAp.Execute_Update_Log
                Exit Function
            Case Else
                Call UpDateFileAp.WriteLog_EU("XML読込みに失敗しました。:" & FileName)
                Execute_Update_Log = UpDateFileAp.Execute_Update_Log
                Exit Function
        End Select

        Call WriteLog("XML読み取り成功")

        UpDateFileAp.MySelfUpdatePath = ""
        UpDateFileAp.MySelfUpdateName = ""

        ' FoundPathIndex -1 is taken as no match, and the default install path is then added as
        ' the candidate folder.
        Call UpDateFileAp.GetModulePath(0)
        If UpDateFileAp.FoundPathIndex = -1 Then
            Call UpDateFileAp.AddFoundPathList(UpDateFileAp.DefaultInstallPath)
        End If

        Call UpDateFileAp.ExpandPathParams()

        Call WriteLog("プロセス削除スタート")
        ' A nonzero result stops the run, and entries whose TerminateExe is &H2 are listed as the
        ' processes that could not be ended. Result is reused below as the loop index once it has
        ' been tested.
        Result = UpDateFileAp.DestroyApp()

        If Result <> 0 Then
            ResString = "終了出来ないプロセスが" & UpDateFileAp.ActiveProcess & "つあります" & vbCrLf
            For Result = 0 To UpDateFileAp.ChangeFilesIndex
                If UpDateFileAp.ChangeFiles(Result).TerminateExe = &H2 Then
                    ResString = ResString & UpDateFileAp.ChangeFiles(Result).ModuleName & vbCrLf
                End If
            Next
            Call UpDateFileAp.WriteLog_EU(ResString)
            Execute_Update_Log = UpDateFileAp.Execute_Update_Log
            Exit Function
        End If

        ' An index above 0 means the module was found in more than one folder, so the target is
        ' ambiguous. For example, index 1 is logged as "2つ". This check runs before the delete step,
        ' so nothing is deleted for an update that stops here.
        If UpDateFileAp.FoundPathIndex <> 0 Then
            ResString = "該当モジュールを" & (UpDateFileAp.FoundPathIndex + 1) & "つ発見した為、アップデートフォルダが確定出来ません" & vbCrLf
            For Result = 0 To UpDateFileAp.FoundPathIndex
                ResString = ResString & "[" & Result & "]" & UpDateFileAp.FoundPath(Result) & vbCrLf
            Next
            Call UpDateFileAp.WriteLog_EU(ResString)
            Execute_Update_Log = UpDateFileAp.Execute_Update_Log
            Exit Function
        End If

        Call WriteLog("ファイル削除スタート")
        ' Unlike the other steps, a delete failure is only logged and the run goes on to the copy.
        ' CopyStatus &H80 marks a file and &H81 a folder that could not be removed.
        Result = UpDateFileAp.DeleteUpDateFiles()
        If Result <> 0 Then
            ResString = "削除出来ないファイル、フォルダがあります" & vbCrLf
            For Result = 0 To UpDateFileAp.ChangeFilesIndex
                Select Case UpDateFileAp.ChangeFiles(Result).CopyStatus
                    Case &H80
                        ResString = ResString & "削除エラーファイル:" & UpDateFileAp.ChangeFiles(Result).ModuleName & vbCrLf
                    Case &H81
                        ResString = ResString & "削除エラーフォルダ:" & UpDateFileAp.ChangeFiles(Result).ModulePath & vbCrLf
                End Select
            Next
            Call UpDateFileAp.WriteLog_EU(ResString)
        End If

        ' Paths are expanded and processes stopped a second time after deletion, and the result of
        ' this second DestroyApp does not stop the run.
        UpDateFileAp.ExpandPathParams()

        Call WriteLog("プロセス削除２回目スタート")
        UpDateFileAp.DestroyApp()

        Call WriteLog("コピースタート")
        ' CopyStatus &H1 to &H4 map to a source that was not transferred, a checksum mismatch, a
        ' folder that cannot be created, and a file in use or read-only. Any other nonzero code is
        ' logged as its number.
        If UpDateFileAp.CopyUpDateFiles() <> 0 Then
            ResString = ""
            For Result = 0 To UpDateFileAp.ChangeFilesIndex
                If UpDateFileAp.ChangeFiles(Result).CopyStatus <> &H0 Then
                    ResString = ResString & UpDateFileAp.ChangeFiles(Result).ModuleName
                    Select Case UpDateFileAp.ChangeFiles(Result).CopyStatus
                        Case &H1
                            ResString = ResString & "：コピー元ファイルが転送されていません"
                        Case &H2
                            ResString = ResString & "：ファイルのチェックサムが合致しません"
                        Case &H3
                            ResString = ResString & "：ディレクトリが作成出来ません"
                        Case &H4
                            ResString = ResString & "：ファイルが使用中か書込み禁止です"
                        Case Else
                            ResString = ResString & "：" & UpDateFileAp.ChangeFiles(Result).CopyStatus
                    End Select
                    ResString = ResString & vbCrLf
                End If
            Next
            Call UpDateFileAp.WriteLog_EU("コピーが失敗しました" & vbCrLf & ResString)
            Execute_Update_Log = UpDateFileAp.Execute_Update_Log
            Exit Function
        End If

        Call WriteLog("ファイル実行スタート")
        If UpDateFileAp.ExecuteUpdateFile() <> 0 Then
            ResString = ""
            For Result = 0 To UpDateFileAp.ChangeFilesIndex
                ' An Execute value of 999 marks the entries that failed to run.
                If UpDateFileAp.ChangeFiles(Result).Execute = 999 Then
                    ResString = ResString & UpDateFileAp.ChangeFiles(Result).ModuleName & vbCrLf
                End If
            Next
            Call UpDateFileAp.WriteLog_EU("ファイルの実行が失敗しました" & vbCrLf & ResString)
            Execute_Update_Log = UpDateFileAp.Execute_Update_Log
            Exit Function
        End If

        Execute_UpDate = &H0

        ' The self-update path and name are handed to the caller only here, after every step has
        ' passed.
        MySelfUpdatePath = UpDateFileAp.MySelfUpdatePath
        MySelfUpdateName = UpDateFileAp.MySelfUpdateName

        Execute_Update_Log = UpDateFileAp.Execute_Update_Log

    End Function

    Private Function WriteLog(ByVal msg As String)


    End Function

    'XMLファイルに書き出す
    Public Function XMLOutPutX(ByVal cls As UpDateFile, ByVal FileName As String)
        ' FileMode.Create truncates an existing file, so the whole UpDateFile replaces the old
        ' contents.
        Dim xs As New XmlSerializer(GetType(UpDateFile))
        'ファイル書き込みストリームを作成
        Dim fs As New FileStream(FileName, FileMode.Create)

        'XMLに出力
        xs.Serialize(fs, cls)
        fs.Close()

    End Function
    'XMLファイルから読み込む
    Public Function XMLInputX(ByRef cls As UpDateFile, ByVal FileName As String) As Integer
        Dim xs As New XmlSerializer(GetType(UpDateFile))
        Dim fs As FileStream
        ' Returns 0 on success, 1 when the file cannot be opened and 2 when the XML cannot be
        ' turned into an UpDateFile. Execute_UpDate treats any other value as a generic read
        ' error.
        XMLInputX = &H0
        Try
            fs = New FileStream(FileName, FileMode.Open, FileAccess.Read)
        Catch ex As Exception
            XMLInputX = &H1
            Exit Function
        End Try
        Try
            ' cls is assigned only when Deserialize succeeds, so on code 2 the caller keeps its
            ' own instance. The stream is closed after both outcomes.
            cls = CType(xs.Deserialize(fs), UpDateFile)
        Catch ex As Exception
            XMLInputX = &H2
        End Try
        fs.Close()
    End Function


End Class
