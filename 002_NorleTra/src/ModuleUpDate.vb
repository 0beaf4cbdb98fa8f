' Runs an update described by an XML file. XMLInputX deserializes the file into an UpDateFile, and
' Execute_UpDate then takes that object group by group through these steps: stopping processes,
' settling on one install folder, deleting old files, copying new ones and running them. A failure
' to stop processes, settle the folder, copy or run ends the whole run. Execute_UpDate returns 0
' when every group completed and 1 otherwise, and each exit copies the UpDateFile's log text to
' Execute_Update_Log. XMLOutPutX writes an UpDateFile in the same XML form.
Imports System.IO
Imports System.Xml.Serialization

Public Class ModuleUpDate

    Const LogNum As Integer = 1
    ''' <summary>
    ''' Cleared at the start of each run and copied from the UpDateFile's log on every exit path, so
    ''' it holds that run's messages.
    ''' </summary>
    Public Execute_Update_Log As String

    ''' <summary>
    ''' Filled after each completed group, so after a run these hold the values from the last group
    ''' that completed.
    ''' </summary>
    Public MySelfUpdatePath As String
    Public MySelfUpdateName As String

    Public Function Execute_UpDate(ByVal FileName As String, ByVal OpOption As String) As Integer

        Dim ret As Integer
        Dim rc As String, lp As Integer, RetVal As Integer

        Dim cls As UpDateFile
        cls = New UpDateFile
        ' 1 means failure. Each group sets it back to 1 and only a group that finishes copy and
        ' execute sets it to 0, so every error exit returns it as 1.
        RetVal = 1
        cls.Execute_Update_Log = ""
        Execute_Update_Log = ""

        ' XMLInputX reports open and parse failures as return codes 1 and 2, so this loop repeats
        ' only when an exception escapes it, for example from the XmlSerializer constructor.
        ' LoadRetry starts at 5 and drops by one on each pass. After six failing passes it is -1,
        ' and the loop stops with ret forced to 0, so processing continues with the UpDateFile as
        ' constructed.
        Dim LoadRetry As Integer = 5
        Dim LoadFlag As Integer
        Do
            Try
                ret = XMLInputX(cls, FileName)
                LoadFlag = 1
            Catch ex As Exception
                LoadFlag = 0
            End Try
            If LoadFlag = 0 Then
                WriteLog(LogNum, "アップデート設定ファイルの読込みに失敗しました。Retry=" & LoadRetry.ToString)
                GC.Collect()
            End If
            LoadRetry -= 1

            If LoadRetry < 0 Then
                ret = 0
                LoadFlag = 1
                WriteLog(LogNum, "アップデート設定ファイルの読込みに失敗しました。処理を続行します")
            End If
        Loop While (LoadFlag = 0)


        Select Case ret
            Case 1
                cls.WriteLog_EU("XML読込みに失敗しました。ファイルが存在するか確認して下さい:" & FileName)
                Execute_Update_Log = cls.Execute_Update_Log
                Execute_UpDate = RetVal
            Case 2
                cls.WriteLog_EU("XML複合化に失敗しました。XMLの内容を確認して下さい:" & FileName)
                Execute_Update_Log = cls.Execute_Update_Log
                Execute_UpDate = RetVal
            Case 0

                WriteLog(LogNum, "XML読み取り成功")

                cls.MySelfUpdatePath = ""
                cls.MySelfUpdateName = ""

                'ディフォルトのインストールパスを捜索
                cls.GetModulePath(0)

                ' FoundPathIndex is the last valid index of the found-path list, so -1 means
                ' nothing was found, and the default install path becomes the single candidate.
                If cls.FoundPathIndex = -1 Then
                    cls.AddFoundPathList(cls.DefaultInstallPath)
                End If

                'パスパラメータを展開
                cls.ExpandPathParams()

                Dim GroupNo As Integer
                ' Groups run from 0 through GetMaxGroupNum inclusive; if that is negative, the
                ' body never runs and RetVal stays 1.
                For GroupNo = 0 To cls.GetMaxGroupNum()
                    cls.NowGroup = GroupNo
                    RetVal = 1

                    WriteLog(LogNum, "プロセス削除スタート")

                    '実行中のプロセスを停止 

                    '該当アプリケーション停止
                    ret = cls.DestroyApp()
                    ' A process that DestroyApp cannot stop aborts the run; the entries whose
                    ' TerminateExe is 2 are named in the log.
                    If ret <> 0 Then

                        rc = "[" & GroupNo & "]終了出来ないプロセスが" & cls.ActiveProcess & "つあります" & vbCrLf


                        For lp = 0 To cls.ChangeFilesIndex
                            If cls.ChangeFiles(lp).TerminateExe = 2 Then
                                rc = rc & cls.ChangeFiles(lp).ModuleName & vbCrLf
                            End If
                        Next

                        cls.WriteLog_EU(rc)
                        Execute_Update_Log = cls.Execute_Update_Log
                        Execute_UpDate = RetVal
                        Exit Function
                    End If
                    '出来なかったら中止

                    'アップデートフォルダの場所を特定
                    If cls.FoundPathIndex <> 0 Then
                        rc = "[" & GroupNo & "]該当モジュールを" & cls.FoundPathIndex + 1 & "つ発見した為、アップデートフォルダが確定出来ません" & vbCrLf
                        For lp = 0 To cls.FoundPathIndex

                            rc = rc & "[" & lp & "]" & cls.FoundPath(lp) & vbCrLf
                        Next
                        cls.WriteLog_EU(rc)
                        Execute_Update_Log = cls.Execute_Update_Log
                        Execute_UpDate = RetVal
                        Exit Function
                    End If

                    WriteLog(LogNum, "ファイル削除スタート")

                    '出来たら古いモジュールを削除
                    ret = cls.DeleteUpDateFiles()
                    ' Delete failures are only logged, and the group still goes on to copy.
                    If ret <> 0 Then

                        rc = "[" & GroupNo & "]削除出来ないファイル、フォルダがあります" & vbCrLf
                        For lp = 0 To cls.ChangeFilesIndex
                            Select Case cls.ChangeFiles(lp).CopyStatus
                                Case UpDateFile.CopyStatusEnum.StatusFileDeleteError
                                    rc = rc & "削除エラーファイル:" & cls.ChangeFiles(lp).ModuleName & vbCrLf
                                Case UpDateFile.CopyStatusEnum.StatusDirDeleteError
                                    rc = rc & "削除エラーフォルダ:" & cls.ChangeFiles(lp).ModulePath & vbCrLf
                            End Select
                        Next
                        cls.WriteLog_EU(rc)
                    End If
                    'パスパラメータを展開
                    cls.ExpandPathParams()

                    WriteLog(LogNum, "プロセス削除２回目スタート")

                    '実行中のプロセスを停止(2)
                    cls.DestroyApp()
                    WriteLog(LogNum, "コピースタート")

                    'ファイルコピーCopy
                    ret = cls.CopyUpDateFiles
                    ' Each entry whose CopyStatus is not StatusNull is listed with a reason; a
                    ' status without its own case is written as its value.
                    If ret <> 0 Then
                        rc = ""
                        For lp = 0 To cls.ChangeFilesIndex
                            If cls.ChangeFiles(lp).CopyStatus <> UpDateFile.CopyStatusEnum.StatusNull Then
                                rc = rc & cls.ChangeFiles(lp).ModuleName
                                Select Case cls.ChangeFiles(lp).CopyStatus
                                    Case UpDateFile.CopyStatusEnum.StatusFileNotFound
                                        rc = rc & "：コピー元ファイルが転送されていません"
                                    Case UpDateFile.CopyStatusEnum.CheckSumError
                                        rc = rc & "：ファイルのチェックサムが合致しません"
                                    Case UpDateFile.CopyStatusEnum.MakeDirectoryError
                                        rc = rc & "：ディレクトリが作成出来ません"
                                    Case UpDateFile.CopyStatusEnum.ErrorFile
                                        rc = rc & "：ファイルが使用中か書込み禁止です"
                                    Case Else
                                        rc = rc & "：" & cls.ChangeFiles(lp).CopyStatus
                                End Select
                                rc = rc & vbCrLf
                            End If
                        Next
                        cls.WriteLog_EU("[" & GroupNo & "]コピーが失敗しました" & vbCrLf & rc)

                        Execute_Update_Log = cls.Execute_Update_Log
                        Execute_UpDate = RetVal
                        Exit Function
                    End If
                    WriteLog(LogNum, "ファイル実行スタート")

                    'ファイル実行実行
                    ret = cls.ExecuteUpdateFile
                    If ret <> 0 Then
                        rc = ""
                        For lp = 0 To cls.ChangeFilesIndex
                            ' An Execute value of 999 marks the entries whose run failed.
                            If cls.ChangeFiles(lp).Execute = 999 Then
                                rc = rc & cls.ChangeFiles(lp).ModuleName & vbCrLf
                            End If
                        Next

                        cls.WriteLog_EU("[" & GroupNo & "]ファイルの実行が失敗しました" & vbCrLf & rc)

                        Execute_Update_Log = cls.Execute_Update_Log
                        Execute_UpDate = RetVal
                        Exit Function
                    End If

                    ' Reached only when every step of this group passed; the next group resets
                    ' RetVal to 1, so the final 0 requires the last group to pass too.
                    RetVal = 0
                    MySelfUpdatePath = cls.MySelfUpdatePath
                    MySelfUpdateName = cls.MySelfUpdateName


                Next
                Execute_Update_Log = cls.Execute_Update_Log
                Execute_UpDate = RetVal
            Case Else
                cls.WriteLog_EU("XML読込みに失敗しました。:" & FileName)
                Execute_Update_Log = cls.Execute_Update_Log
                Execute_UpDate = RetVal
        End Select
    End Function

    ''' <summary>
    ''' Serializes cls to FileName, replacing any existing file, and returns Nothing.
    ''' </summary>
    Public Function XMLOutPutX(ByVal cls As UpDateFile, ByVal FileName As String)

        Dim serializer As New XmlSerializer(GetType(UpDateFile))
        Dim fs As New FileStream(FileName, FileMode.Create)

        serializer.Serialize(fs, cls)

        fs.Close()

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns 0 when the deserialized object has replaced the caller's cls (it is ByRef), 1 when
    ''' the file cannot be opened, and 2 when its content cannot be deserialized; in both failure
    ''' cases cls is left untouched.
    ''' </summary>
    Public Function XMLInputX(ByRef cls As UpDateFile, ByVal FileName As String) As Integer


        Dim serializer As New XmlSerializer(GetType(UpDateFile))
        Dim ErrCode As Integer
        Dim fs As FileStream
        ErrCode = 0

        Try
            fs = New FileStream(FileName, FileMode.Open, FileAccess.Read)
        Catch ex As Exception
            ErrCode = 1 'XML読込みに失敗した

            XMLInputX = ErrCode
            Exit Function
        End Try


        Try
            cls = serializer.Deserialize(fs)
        Catch ex As Exception
            ErrCode = 2 'XML複合化に失敗した
        End Try

        ' Reached after both a successful read and a failed deserialize, so the stream is closed
        ' in either case.
        fs.Close()

        XMLInputX = ErrCode

    End Function

End Class
