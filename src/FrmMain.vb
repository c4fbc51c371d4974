''' <summary>
''' Main window that starts only when no earlier instance is running, sends button clicks to the
''' write and exit jobs, and gathers serial bytes into the shared RxBuffer. While Ctrl is held,
''' keyState is 1, and a double-click on the progress label then shows the detailed version message.
''' The timeout timer reports expiry by setting the shared ComStatus to Sts_TimeOut.
''' </summary>
Public Class FrmMain

#Region "Declare variables"
    ''' <summary>
    ''' Holds 0 while Ctrl is up and 1 while it is held; no other value is ever assigned.
    ''' </summary>
    Dim keyState As Integer = 0
#End Region

#Region "Hold the Ctrl key down and double click on the Progress Label"
    Private Sub FrmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Select Case keyState
            Case 0
                ' Only the change from 0 to 1 is acted on, so auto-repeated KeyDown events while
                ' Ctrl stays down change nothing.
                If e.KeyCode = Keys.ControlKey Then
                    keyState = 1
                End If
        End Select

    End Sub

    Private Sub FrmMain_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        Select Case keyState
            Case 1
                If e.KeyCode = Keys.ControlKey Then
                    keyState = 0
                End If
        End Select

    End Sub

    Private Sub LblProgress_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LblProgress.DoubleClick
        If (keyState = 1) Then
            keyState = 0
            Call SubMsg(MSG_VERSION_DETAIL, "")
        End If
    End Sub
#End Region

#Region "When the form is loaded, the below subs will be executed."
    Private Sub FrmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' When PrevInstance reports True, the form closes before any buttons, progress bar or
        ' timer are initialised.
        If PrevInstance() = False Then
            Call InitButton()
            Call InitProgressBar()
            Call InitTimer()
        Else
            Me.Close()
        End If
    End Sub
#End Region

#Region "Buttons click event "
    Private Sub BtnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnExit.Click
        Call Btn_Exit_Job()
    End Sub

    Private Sub BtnWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnWrite.Click
        Call Btn_Write_Job()
    End Sub
#End Region

#Region "Timer click event"
    Private Sub TimComportWait_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimComportWait.Tick
        ' Stopping inside its own Tick makes this timer fire only once per start.
        TimComportWait.Stop()
    End Sub

    Private Sub TimTimeout_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimTimeout.Tick
        TimTimeout.Stop()
        ComStatus = Sts_TimeOut
    End Sub
#End Region

#Region "Receive Data Event"
    Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        ' Drains every byte now waiting, but stores only while the index is inside the buffer:
        ' with a length of 8 and an index of 8, the byte is read and dropped.
        Do While (SerialPort1.BytesToRead <> 0)
            Dim rxByte As Byte = CByte(SerialPort1.ReadByte)
            If RxReceivedIndex >= 0 AndAlso RxReceivedIndex < RxBuffer.Length Then
                RxBuffer(RxReceivedIndex) = rxByte
                RxReceivedIndex += 1
            End If
        Loop

    End Sub
#End Region

#Region "Menu"
    Private Sub GUIVersionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GUIVersionToolStripMenuItem.Click
        Call SubMsg(MSG_VERSION, "")
    End Sub
#End Region

End Class
