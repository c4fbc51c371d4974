' Opens and closes the main form's shared serial port at 38400 baud, no parity and one stop bit,
' with RTS and DTR off. Both open routines return False instead of raising.
Option Strict Off
Option Explicit On

Module modSerialPort
	Public Function PortOpen(ByRef PortSettings As String, ByRef Mode As Short) As Boolean

		On Error GoTo PortOpen_Err

        ' With no port selected, the function exits at its default of False without touching the
        ' port.
        If modDefine.strSelectComPort = "" Then
            Exit Function
        End If

		With FrmMain.SerialPort1
			.PortName = modDefine.strSelectComPort
			.BaudRate = 38400
			.Parity = System.IO.Ports.Parity.None
			.StopBits = System.IO.Ports.StopBits.One
			.RtsEnable = False
			.DtrEnable = False
			.ReceivedBytesThreshold = 2
			' The buffers are discarded only after Open, which clears bytes left from earlier
			' traffic before the first command.
			.Open()
			.DiscardOutBuffer()
			.DiscardInBuffer()
		End With

		PortOpen = True
		Exit Function

PortOpen_Err: 
		PortOpen = False
	End Function
	
	Public Function PortOpen2(ByVal strPortName As String) As Boolean
		
		On Error GoTo PortOpen_Err
		
		With FrmMain
			.SerialPort1.PortName = strPortName
			.SerialPort1.BaudRate = 38400
			.SerialPort1.Parity = System.IO.Ports.Parity.None
			.SerialPort1.StopBits = System.IO.Ports.StopBits.One
			.SerialPort1.RtsEnable = False
			.SerialPort1.DtrEnable = False
			.SerialPort1.ReceivedBytesThreshold = 2
			.SerialPort1.Open()
			.SerialPort1.DiscardOutBuffer()
			.SerialPort1.DiscardInBuffer()
		End With
		
		PortOpen2 = True
		Exit Function
		
PortOpen_Err: 
		PortOpen2 = False
	End Function
	
	Public Sub PortClose()
		
		FrmMain.SerialPort1.Close()
		
	End Sub
End Module
