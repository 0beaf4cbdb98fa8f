''' <summary>
''' Runs an update described by an XML file: the file is deserialized into an UpDateFile object, its
''' module paths are resolved, and then each group number from 0 to GetMaxGroupNum is processed in
''' order. For each group it stops running processes, deletes old files, stops processes again,
''' copies new files and runs the files to execute. The whole run stops at the first group that
''' fails. Errors go through the UpDateFile log, which is copied into Execute_Update_Log before
''' returning, and the return value is 0 only when every group finished. XMLInputX and XMLOutPutX
''' read and write that object with XmlSerializer.
''' </summary>
Public Class ModuleUpDate
    ''' <summary>
    ''' Copy of the UpDateFile log text, filled on every return path so a caller can read it after
    ''' Execute_UpDate.
    ''' </summary>
    Public Execute_Update_Log As String '-t対応
    ''' <summary>
    ''' These two fields are copied from the UpDateFile object after each completed group, so they
    ''' hold the values from the last group that completed.
    ''' </summary>
    Public MySelfUpdatePath As String 'Mactorを作ったツールの置き場所　　-t対応
    Public MySelfUpdateName As String 'Mactorを作ったツール実行ファイル名　-t対応
    Public Function Execute_UpDate(ByVal FileName As String, ByVal OpOption As String) As Integer
        Dim GroupNo As Integer, lg2 As Integer, TmpMsg As String
        Dim Ret As Integer
        Dim RetVal As Integer
        Dim RetMax As Integer
        Dim Upd As New RentaVia.UpDateFile
        ' Starts at 1, and each group sets it back to 1, so any return before a group completes
        ' reports failure.
        RetVal = 1 'default ERROR
        Upd.Execute_Update_Log = ""
        Execute_Update_Log = ""
        'XML読込み
        Ret = XMLInputX(Upd, FileName)
        Select Case Ret
            Case 0 '読み込み成功
            Case 1 '読み込み失敗（ファイル不存在）
                Upd.WriteLog_EU("XML読込みに失敗しました。ファイルが存在するか確認して下さい:" & FileName)
                Execute_Update_Log = Upd.Execute_Update_Log
                ' When reading fails, Upd is still the newly created object, so the log text comes
                ' from it and not from the XML.
                Return RetVal
            Case 2 '復号失敗
                Upd.WriteLog_EU("XML複合化に失敗しました。XMLの内容を確認して下さい:" & FileName)
                Execute_Update_Log = Upd.Execute_Update_Log
                Return RetVal
            Case Else '未定義エラー？
                Upd.WriteLog_EU("XML読込みに失敗しました。:" & FileName)
                Execute_Update_Log = Upd.Execute_Update_Log
                Return RetVal
        End Select
        'XMLを読めたら
        Me.WriteLog("XML読み取り成功")
        ' Cleared after loading so that only values set during this run reach the MySelfUpdate
        ' fields.
        Upd.MySelfUpdatePath = ""
        Upd.MySelfUpdateName = ""
        'ダミー実行
        Upd.GetModulePath(0)
        ' When no module path was found, the default install path becomes the only candidate
        ' folder.
        If Upd.FoundPathIndex = -1 Then
            'パスそのままセット
            Upd.AddFoundPathList(Upd.DefaultInstallPath)
        End If
        Upd.ExpandPathParams()
        RetMax = Upd.GetMaxGroupNum '-t対応
        ' The bounds are inclusive, so a GetMaxGroupNum of 2 runs groups 0, 1 and 2. A negative
        ' result runs no group and the method returns 1.
        For GroupNo = 0 To RetMax
            Upd.NowGroup = GroupNo
            RetVal = 1
            'アプリ停止
            Me.WriteLog("プロセス削除スタート")
            Ret = Upd.DestroyApp()
            If Ret <> 0 Then
                ' Files whose TerminateExe is 2 are listed as the processes that could not be
                ' stopped.
                TmpMsg = "[" & GroupNo & "]終了出来ないプロセスが" & Upd.ActiveProcess & "つあります" & vbCrLf
                For lg2 = 0 To Upd.ChangeFilesIndex
                    If Upd.ChangeFiles(lg2).TerminateExe = 2 Then
                        TmpMsg &= Upd.ChangeFiles(lg2).ModuleName & vbCrLf
                    End If
                Next
                Upd.WriteLog_EU(TmpMsg)
                Execute_Update_Log = Upd.Execute_Update_Log
                Return RetVal
            End If
            ' FoundPathIndex is the index of the last found path, so only 0 lets the group go on.
            ' With an index of 1, the message reports 2 modules and lists paths [0] and [1].
            If Upd.FoundPathIndex <> 0 Then
                '２発見された場合
                TmpMsg = "[" & GroupNo & "]該当モジュールを" & (Upd.FoundPathIndex + 1) & "つ発見した為、アップデートフォルダが確定出来ません" & vbCrLf
                For lg2 = 0 To Upd.FoundPathIndex
                    TmpMsg &= "[" & lg2 & "]" & Upd.FoundPath(lg2) & vbCrLf
                Next
                Upd.WriteLog_EU(TmpMsg)
                Execute_Update_Log = Upd.Execute_Update_Log
                Return RetVal
            End If
            Me.WriteLog("ファイル削除スタート")
            ' Delete failures are only logged, and the group goes on to the copy step.
            If Upd.DeleteUpDateFiles() <> 0 Then
                'ファイルが残ってる場合、エラーだけ
                TmpMsg = "[" & GroupNo & "]削除出来ないファイル、フォルダがあります" & vbCrLf
                For lg2 = 0 To Upd.ChangeFilesIndex
                    Select Case Upd.ChangeFiles(lg2).CopyStatus
                        Case ModuleStatus.DeleteError
                            TmpMsg &= "削除エラーファイル:" & Upd.ChangeFiles(lg2).ModuleName & vbCrLf
                        Case ModuleStatus.DirDeleteError
                            TmpMsg &= "削除エラーフォルダ:" & Upd.ChangeFiles(lg2).ModulePath & vbCrLf
                    End Select
                Next
                Upd.WriteLog_EU(TmpMsg)
            End If
            ' After deletion, paths are expanded again and processes are stopped a second time.
            ' The result of this second DestroyApp is not checked.
            Upd.ExpandPathParams()
            Me.WriteLog("プロセス削除２回目スタート")
            Upd.DestroyApp()
            Me.WriteLog("コピースタート")
            'コピー失敗
            If Upd.CopyUpDateFiles() <> 0 Then
                'コピー失敗　エラー内容
                TmpMsg = ""
                For lg2 = 0 To Upd.ChangeFilesIndex
                    If Upd.ChangeFiles(lg2).CopyStatus <> ModuleStatus.OK Then
                        TmpMsg &= Upd.ChangeFiles(lg2).ModuleName
                        ' Known statuses get a readable reason, and any other status is appended
                        ' as its numeric value.
                        Select Case Upd.ChangeFiles(lg2).CopyStatus
                            Case ModuleStatus.NoInstallSource
                                TmpMsg &= "：コピー元ファイルが転送されていません"
                            Case ModuleStatus.CheckSumError
                                TmpMsg &= "：ファイルのチェックサムが合致しません"
                            Case ModuleStatus.MakeDirError
                                TmpMsg &= "：ディレクトリが作成出来ません"
                            Case ModuleStatus.WriteError
                                TmpMsg &= "：ファイルが使用中か書込み禁止です"
                            Case Else
                                TmpMsg &= "：" & Upd.ChangeFiles(lg2).CopyStatus
                        End Select
                        TmpMsg &= vbCrLf
                    End If
                Next
                Upd.WriteLog_EU("[" & GroupNo & "]コピーが失敗しました" & vbCrLf & TmpMsg)
                Execute_Update_Log = Upd.Execute_Update_Log
                Return RetVal
            End If
            Me.WriteLog("ファイル実行スタート")
            '実行失敗
            If Upd.ExecuteUpdateFile() <> 0 Then
                '実行失敗エラー内容
                TmpMsg = ""
                For lg2 = 0 To Upd.ChangeFilesIndex
                    ' An Execute value of 999 marks a file whose run failed.
                    If Upd.ChangeFiles(lg2).Execute = 999 Then
                        TmpMsg &= Upd.ChangeFiles(lg2).ModuleName & vbCrLf
                    End If
                Next
                Upd.WriteLog_EU("[" & GroupNo & "]ファイルの実行が失敗しました" & vbCrLf & TmpMsg)
                Execute_Update_Log = Upd.Execute_Update_Log
                Return RetVal
            End If
            ' Reaching this line means the group passed every step.
            RetVal = 0 'stoped errorflag
            '-t対応関係　ここから
            MySelfUpdatePath = Upd.MySelfUpdatePath
            MySelfUpdateName = Upd.MySelfUpdateName
            '-t対応関係　ここまで
        Next
        '-t対応関係　ここから
        Execute_Update_Log = Upd.Execute_Update_Log
        '-t対応関係　ここまで

        Return RetVal
    End Function
    ''' <summary>
    ''' ログ出力用
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <remarks></remarks>
    Private Function WriteLog(ByVal msg As String)

    End Function

    ''' <summary>
    ''' FileMode.Create replaces any existing file at FileName.
    ''' </summary>
    Public Function XMLOutPutX(ByVal cls As UpDateFile, ByVal FileName As String)
        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(UpDateFile))
        Dim fs As IO.FileStream = New IO.FileStream(FileName, IO.FileMode.Create)
        serializer.Serialize(fs, cls)
        fs.Close()
    End Function
    ''' <summary>
    ''' cls is ByRef, so the deserialized object replaces the caller's object. If reading or
    ''' deserializing fails, the caller's object is left as it was.
    ''' </summary>
    Public Function XMLInputX(ByRef cls As UpDateFile, ByVal FileName As String) As Integer
        '0 読み込み成功
        '1 読み込み失敗（ファイル不存在）
        '2 復号失敗
        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(UpDateFile))
        Dim fs As IO.FileStream
        Dim LoopCount As Integer
        LoopCount = 0
        Try
            ' Any open error, such as a missing file or no access, returns 1 before deserializing.
            fs = New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
        Catch ex As Exception
            LoopCount = 1
            Return LoopCount
        End Try
        Try
            'XMLから復元
            cls = DirectCast( _
                serializer.Deserialize(fs), UpDateFile)
        Catch ex As Exception
            LoopCount = 2 '復号出来なかったら
        End Try

        ' Reached after both success and a deserialize error, so the stream is closed in either
        ' case.
        fs.Close()

        Return LoopCount
    End Function
End Class
