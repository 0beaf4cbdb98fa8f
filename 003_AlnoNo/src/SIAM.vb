''' <summary>
''' The periodic SIA runner: every SendInterval seconds of SIA.conf it starts SIA_thread (an SIA)
''' if the last run has ended (smStartSIA, set back to 1 by SIA and LogOnOff).
''' </summary>
Public Class SIAM
    Private Const LogNum As Integer = 5

    Public Sub SIAM_Load()
        Dim Options As Conf = ConfManagement.GetConf_SIAM(LogNum)
        ' No run has started yet.
        startup.smStartSIA = 1
        Do
            System.Threading.Thread.Sleep(Options.SendCountDown * 1000)
            If startup.smStartSIA = 1 Then
                startup.smStartSIA = 0
                LogManagement.WriteLog(LogNum, "SIA起動")
                startup.SIA_thread = New System.Threading.Thread(AddressOf New SIA().frmSIA_Load)
                startup.SIA_thread.IsBackground = True
                startup.SIA_thread.Start()
            End If
        Loop
    End Sub
End Class
