''' <summary>
''' Drives an update run: loads an UpDateFile description from an XML file through XML
''' serialization, then applies it group by group and returns 0 for success or 1 for failure.
''' Execute_UpDate creates the UpDateFile object and lets XMLInputX replace it with the deserialized
''' one. It then settles on the target folder. For each group number from 0 to GetMaxGroupNum it
''' calls DestroyApp, DeleteUpDateFiles, CopyUpDateFiles and ExecuteUpdateFile in that order.
''' Failure messages go through the UpDateFile's WriteLog_EU, and its collected log text is copied
''' to Execute_Update_Log before the method returns. XMLOutPutX writes an UpDateFile in the same XML
''' form that XMLInputX reads back.
''' </summary>
Public Class ModuleUpDate

    ''' <summary>
    ''' Log channel number passed to every LogManagement.WriteLog call in this class.
    ''' </summary>
    Private Const LogNum = 1
    ''' <summary>
    ''' Copy of the UpDateFile's collected log text, refreshed before every return from
    ''' Execute_UpDate so the caller can show why an update failed.
    ''' </summary>
    Public Execute_Update_Log As String
    ''' <summary>
    ''' These two are overwritten from the UpDateFile only when a group completes every step;
    ''' otherwise they keep their earlier values.
    ''' </summary>
    Public MySelfUpdatePath As String
    Public MySelfUpdateName As String

    ''' <summary>
    ''' Returns 0 only when every group from 0 to GetMaxGroupNum completes, and any checked step
    ''' that fails returns 1 at once. If GetMaxGroupNum is below 0, the loop never runs and 1 is
    ''' kept.
    ''' </summary>
    Public Function Execute_UpDate(ByVal FileName As String, ByVal OpOption As String) As Integer
        Dim cls As New UpDateFile
        Dim UnpackStateXML As Integer
        Dim i As Integer
        Dim GroupNo As Integer
        Dim RetCode As String
        Dim UpdateStateXML As Integer
        Dim MaxGroupNum As Integer

        Execute_UpDate = 1 '異常終了
        cls.Execute_Update_Log = ""
        Execute_Update_Log = ""

        Dim LoadRetry As Integer
        Dim LoadFlag As Integer
        ' Only an exception thrown out of XMLInputX counts as a failed load and causes a retry;
        ' its return codes 1 and 2 end the loop at once and are handled below. LoadRetry counts
        ' down from 5 to -1, so six failed attempts are made before the code is forced to 0 and
        ' the run continues with the UpDateFile created above.
        LoadRetry = 5
        Do
            Try
                UnpackStateXML = XMLInputX(cls, FileName)
                LoadFlag = 1
            Catch ex As Exception
                LoadFlag = 0
            End Try
            If LoadFlag = 0 Then
                LogManagement.WriteLog(LogNum, "アップデート設定ファイルの読込みに失敗しました。" & _
                            "Retry=" & LoadRetry.ToString)
                GC.Collect()
            End If
            LoadRetry = LoadRetry - 1
            If LoadRetry < 0 Then
                UnpackStateXML = 0
                LoadFlag = 1
                LogManagement.WriteLog(LogNum, "アップデート設定ファイルの読込みに失敗しました。" & _
                           "処理を続行します")
            End If
        Loop While LoadFlag = 0
        ' 0 means loaded; 1 is an open failure and 2 a deserialization failure, as returned by
        ' XMLInputX.
        Select Case UnpackStateXML
            Case 0, Nothing
            Case 1
                cls.WriteLog_EU("XML読込みに失敗しました。ファイルが存在するか確認して下さい:" & FileName) : Execute_Update_Log = cls.Execute_Update_Log : Return 1
            Case 2
                cls.WriteLog_EU("XML複合化に失敗しました。XMLの内容を確認して下さい:" & FileName) : Execute_Update_Log = cls.Execute_Update_Log : Return 1
            Case Else
                cls.WriteLog_EU("XML読込みに失敗しました。:" & FileName) : Execute_Update_Log = cls.Execute_Update_Log : Return 1
        End Select
        LogManagement.WriteLog(LogNum, "XML読み取り成功")

        cls.MySelfUpdatePath = ""
        cls.MySelfUpdateName = ""
        ' A FoundPathIndex of -1 after the search means no copy of the module was found, so the
        ' default install path is added as the candidate folder.
        cls.GetModulePath(0)
        If cls.FoundPathIndex = -1 Then
            cls.AddFoundPathList(cls.DefaultInstallPath)
        End If
        cls.ExpandPathParams()

        MaxGroupNum = cls.GetMaxGroupNum()
        ' Each group runs the same steps on the one UpDateFile, with NowGroup set to the current
        ' number first.
        For GroupNo = 0 To MaxGroupNum
            cls.NowGroup = GroupNo
            'プロセス削除
            LogManagement.WriteLog(LogNum, "プロセス削除スタート")
            UpdateStateXML = cls.DestroyApp()
            ' Processes that could not be ended are the entries whose TerminateExe is 2; their
            ' names are listed in the error.
            If UpdateStateXML <> 0 Then
                RetCode = "[" & GroupNo & "]終了出来ないプロセスが" & cls.ActiveProcess & "つあります" & vbCrLf
                For i = 0 To cls.ChangeFilesIndex
                    If cls.ChangeFiles(i).TerminateExe = 2 Then
                        RetCode = RetCode & cls.ChangeFiles(i).ModuleName & vbCrLf
                    End If
                Next i
                cls.WriteLog_EU(RetCode)
                Execute_Update_Log = cls.Execute_Update_Log
                Return 1
            End If

            '対象フォルダ確定
            If cls.FoundPathIndex <> 0 Then
                ' Exactly one folder must be found, which is FoundPathIndex 0. With two found
                ' (index 1), the message reports 2 and lists [0] and [1].
                RetCode = "[" & GroupNo & "]該当モジュールを" & cls.FoundPathIndex + 1 & "つ発見した為、アップデートフォルダが確定出来ません" & vbCrLf
                For i = 0 To cls.FoundPathIndex
                    RetCode = RetCode & "[" & i & "]" & cls.FoundPath(i) & vbCrLf
                Next i
                cls.WriteLog_EU(RetCode)
                Execute_Update_Log = cls.Execute_Update_Log
                Return 1
            End If

            'ファイル削除
            LogManagement.WriteLog(LogNum, "ファイル削除スタート")
            UpdateStateXML = cls.DeleteUpDateFiles()
            ' A delete failure is only logged, not returned: status 128 marks a file and 129 a
            ' folder that could not be removed, and the run goes on to the copy.
            If UpdateStateXML <> 0 Then
                RetCode = "[" & GroupNo & "]削除出来ないファイル、フォルダがあります" & vbCrLf
                For i = 0 To cls.ChangeFilesIndex
                    If cls.ChangeFiles(i).CopyStatus = 128 Then
                        RetCode = RetCode & "削除エラーファイル:" & cls.ChangeFiles(i).ModuleName & vbCrLf
                    ElseIf cls.ChangeFiles(i).CopyStatus = 129 Then
                        RetCode = RetCode & "削除エラーフォルダ:" & cls.ChangeFiles(i).ModulePath & vbCrLf
                    End If
                Next i
                cls.WriteLog_EU(RetCode)
            End If
            cls.ExpandPathParams()

            '強制終了2回目
            LogManagement.WriteLog(LogNum, "プロセス削除２回目スタート")
            ' The result of this second termination is not checked, so the copy runs regardless.
            cls.DestroyApp()

            'ファイルコピー
            LogManagement.WriteLog(LogNum, "コピースタート")
            UpdateStateXML = cls.CopyUpDateFiles()
            ' Status 0 means copied. Codes 1 to 4 get fixed descriptions, any other nonzero code
            ' is written as its number, and each failed entry gets one line.
            If UpdateStateXML <> 0 Then
                RetCode = ""
                For i = 0 To cls.ChangeFilesIndex
                    If cls.ChangeFiles(i).CopyStatus <> 0 Then
                        RetCode = RetCode & cls.ChangeFiles(i).ModuleName
                        Select Case cls.ChangeFiles(i).CopyStatus
                            Case 1
                                RetCode = RetCode & "：コピー元ファイルが転送されていません"
                            Case 2
                                RetCode = RetCode & "：ファイルのチェックサムが合致しません"
                            Case 3
                                RetCode = RetCode & "：ディレクトリが作成出来ません"
                            Case 4
                                RetCode = RetCode & "：ファイルが使用中か書込み禁止です"
                            Case Else
                                RetCode = RetCode & "：" & cls.ChangeFiles(i).CopyStatus
                        End Select
                        RetCode = RetCode & vbCrLf
                    End If
                Next i
                cls.WriteLog_EU("[" & GroupNo & "]コピーが失敗しました" & vbCrLf & RetCode)
                Execute_Update_Log = cls.Execute_Update_Log
                Return 1
            End If

            'ファイル実行
            LogManagement.WriteLog(LogNum, "ファイル実行スタート")
            UpdateStateXML = cls.ExecuteUpdateFile()
            If UpdateStateXML <> 0 Then
                RetCode = ""
                For i = 0 To cls.ChangeFilesIndex
                    ' Entries whose Execute is 999 are the ones reported as failed runs.
                    If cls.ChangeFiles(i).Execute = 999 Then
                        RetCode = RetCode & cls.ChangeFiles(i).ModuleName & vbCrLf
                    End If
                Next i
                cls.WriteLog_EU("[" & GroupNo & "]ファイルの実行が失敗しました" & vbCrLf & RetCode)
                Execute_Update_Log = cls.Execute_Update_Log
                Return 1
            End If

            ' Set on every completed group, but a failure in a later group still returns 1.
            Execute_UpDate = 0 '正常終了
            MySelfUpdatePath = cls.MySelfUpdatePath
            MySelfUpdateName = cls.MySelfUpdateName
        Next GroupNo
        Execute_Update_Log = cls.Execute_Update_Log
    End Function

    ''' <summary>
    ''' Serializes the given UpDateFile to FileName, creating or overwriting it; no value is
    ''' returned and errors propagate to the caller.
    ''' </summary>
    Public Function XMLOutPutX(ByVal cls As UpDateFile, ByVal FileName As String)
        Dim sz2 As System.Xml.Serialization.XmlSerializer = _
                 New System.Xml.Serialization.XmlSerializer(GetType(UpDateFile))
        Dim myStream As New System.IO.FileStream(FileName, System.IO.FileMode.Create)

        sz2.Serialize(myStream, cls)
        myStream.Close()
    End Function

    ''' <summary>
    ''' Replaces cls through ByRef with the object read from FileName. Returns 0 on success, 1 if
    ''' the file cannot be opened, or 2 if its content does not deserialize as an UpDateFile; on 2,
    ''' cls keeps its previous object.
    ''' </summary>
    Public Function XMLInputX(ByRef cls As UpDateFile, ByVal FileName As String) As Integer
        Dim obj As System.Xml.Serialization.XmlSerializer = New _
                  System.Xml.Serialization.XmlSerializer(GetType(UpDateFile))
        Dim myStream As System.IO.FileStream  '非暗号化のXMLファイルを開く

        XMLInputX = 0
        Try
            myStream = New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Catch ex As Exception
            XMLInputX = 1                                                           'XML読込み失敗 
            Exit Function
        End Try

        Try
            cls = CType(obj.Deserialize(myStream), UpDateFile)
        Catch ex As Exception
            XMLInputX = 2
        End Try
        ' Closed after either outcome of deserialization; the open-failure path has already exited
        ' with nothing to close.
        myStream.Close()
    End Function
End Class
