' Finds the device's COM port and checks or resets values it keeps in EEPROM. PortDetectJob chains
' the registry lookups and matches their port names against the ports the system reports.
' GetDestination opens that port and reads address entries, and CheckDestination reads from those
' addresses to map a channel-plan byte to a destination string.
Option Strict Off
Option Explicit On

Module modSub
	Public Function PortDetectJob(ByVal tmpTgt As Short, ByRef pStrPortName As String) As Boolean
		Dim index As Integer
		Dim ret As Boolean
		Dim keyInstance() As String
		Dim keyComPort() As String
		Dim strPortName() As String

		index = 0
		ReDim keyInstance(0)
		ReDim keyComPort(0)
		
		' Read before the error handler is set, so a failure here raises to the caller.
		strPortName = System.IO.Ports.SerialPort.GetPortNames()

        On Error GoTo PortDetectJob_Err

        ret = modRegistry.GetRegistrySubKey(tmpTgt, PATH_REG, keyInstance)
        If ret = False Then
            GoTo PortDetectJob_Quit
        End If

        ret = modRegistry.GetRegistryValue(tmpTgt, PATH_REG, keyInstance, keyComPort)
        If ret = False Then
            GoTo PortDetectJob_Quit
        End If
		
		' The returned name comes from the system list, not the registry, at the index that
		' is_OK_ComPort reports.
		ret = is_OK_ComPort(strPortName, keyComPort, index)
		If ret = False Then
			GoTo PortDetectJob_Quit
		Else
			pStrPortName = strPortName(index)
			PortDetectJob = True
			Exit Function
		End If
		
PortDetectJob_Err: 
PortDetectJob_Quit: 
		PortDetectJob = False
	End Function
	
	Public Function GetDestination(ByRef pStrPortName As String, ByRef pReadAdr() As Integer) As Boolean
		Dim ret As Boolean
		
		On Error GoTo Err_Func
		
		ret = modSerialPort.PortOpen2(pStrPortName)
		If ret = False Then
			GoTo Err_Func
		End If
		
		' On success, the port opened above is left open.
		ret = modCommand.SubSendReadEepromPage_Address(modDefine.TargetType, EEP_CH_PLAN_ADR, pReadAdr)
		
		If ret = False Then
			GoTo Err_Func
		Else
			GetDestination = True
			Exit Function
		End If
		
Err_Func: 
		
		GetDestination = False
	End Function
	
	Public Function CheckDestination(ByVal strPortName As String, ByVal readAdr() As Integer, ByRef pStrDestination As String) As Boolean
		Dim ret As Boolean
		Dim i As Integer
		Dim iMax As Integer
		
		' readVal holds one byte per address entry, but the loop reads only indexes 0 to iMax
		' minus one, and only readVal(0) selects the destination. With a single-entry readAdr the
		' loop does not run, ret stays False, and the function returns False.
		iMax = UBound(readAdr)
		ret = False
		Dim readVal(iMax) As Byte
		
		On Error GoTo Err_Func
		
		For i = 0 To iMax - 1
			ret = modCommand.SubSendReadEepromPage_Destination(modDefine.TargetType, readAdr(i), readVal(i))
			If ret Then
				ret = True
			Else
				ret = False
				Exit For
			End If
		Next 
		
		If ret Then
			' An unrecognised channel-plan byte leaves pStrDestination unchanged and returns
			' False.
			Select Case readVal(0)
				Case CH_PLAN_CE33
					pStrDestination = STR_CE3338
					
				Case CH_PLAN_CE42
					pStrDestination = STR_CE4248
					
				Case CH_PLAN_CE51
					pStrDestination = STR_CE5157
					
				Case CH_PLAN_CE62
					pStrDestination = STR_CE6267
					
				Case CH_PLAN_U1416
					pStrDestination = STR_U1424
					
				Case CH_PLAN_U3032
					pStrDestination = STR_U3040
					
				Case CH_PLAN_U4244
					pStrDestination = STR_U4250
					
				Case CH_PLAN_JB
					pStrDestination = STR_JB
					
                Case CH_PLAN_J1
                    pStrDestination = STR_J1234B

				Case Else
					ret = False
			End Select
		End If
		
		CheckDestination = ret
		
		Exit Function
		
Err_Func: 
		
		CheckDestination = False
	End Function
	
	Public Function ReWrite_MainCPU(ByVal tgt As Short) As Boolean
		Dim ret As Boolean
		Dim Status As Short
		
		On Error GoTo Err_Func
		
		SetProgressBarValue(0)
		ret = modCommand.SubWriteMainCPU(tgt, Status)
		If ret = False Then
			GoTo Err_Func
		Else
			ReWrite_MainCPU = True
		End If
		
		Exit Function
Err_Func: 
		
		ReWrite_MainCPU = False
	End Function
	
	Public Function Check_BandcodeAndDestination(ByVal tgt As Short) As Boolean
		Dim bandCode As Byte
		Dim desti As Byte
		Dim bandCodeEeprom As Byte
		Dim destiEeprom As Byte
		Dim readDataBandCode(31) As Byte
		Dim readDataMainBandCode(7) As Byte
		Dim readDataDesti(31) As Byte
		Dim readDataMainDesti(7) As Byte
		
		bandCode = &HFFS
		desti = &HFFS
		bandCodeEeprom = &HFFS
		destiEeprom = &HFFS
		
		On Error GoTo Err_Func
        ' Opens the port named in strSelectComPort. Every exit below, success or failure, passes
        ' through PortClose.
        If modSerialPort.PortOpen(ParityNONE, 1) = False Then
            GoTo Err_Func
        End If

		' The first byte of TX EEPROM page 544 is compared with byte 0 of main EEPROM page 24. On
		' a mismatch that byte becomes &HFF and the whole eight-byte page is written back, so the
		' other seven bytes keep their read values.
		If SubPageReadTXEepRom(tgt, 544, readDataBandCode) Then
			bandCode = readDataBandCode(0)
			If SubPageReadMainEepRom(24, readDataMainBandCode) Then
				bandCodeEeprom = readDataMainBandCode(0)
				
				If bandCode <> bandCodeEeprom Then
					
					readDataMainBandCode(0) = &HFFS
					If Not SubPageWriteMainEepRom(24, readDataMainBandCode) Then
						GoTo Err_Func
					End If
				End If
				
				' The same pattern applies to the destination: byte 0 of TX page 0 is compared
				' with byte 7 of main page 16. True needs all four reads to succeed, and any
				' failed read falls through to Err_Func.
				If SubPageReadTXEepRom(tgt, 0, readDataDesti) Then
					desti = readDataDesti(0)
					If SubPageReadMainEepRom(16, readDataMainDesti) Then
						destiEeprom = readDataMainDesti(7)
						
						If desti <> destiEeprom Then
							
							readDataMainDesti(7) = &HFFS
							If Not SubPageWriteMainEepRom(16, readDataMainDesti) Then
								GoTo Err_Func
							End If
						End If
						
						PortClose()
						Check_BandcodeAndDestination = True
						Exit Function
					End If
				End If
			End If
		End If
		
Err_Func: 
		PortClose()
		Check_BandcodeAndDestination = False
	End Function
	
	Public Function DebugZeroWriteInternalEepromBandCode() As Boolean
		Dim sendData(7) As Byte
		
		On Error GoTo Err_Func
		
		' Read-modify-write, so only byte 0 of the eight-byte page changes.
		If SubPageReadMainEepRom(24, sendData) Then
			sendData(0) = &H0S
			If Not SubPageWriteMainEepRom(24, sendData) Then
				GoTo Err_Func
			End If
		End If
		
		DebugZeroWriteInternalEepromBandCode = True
		Exit Function
		
Err_Func: 
		DebugZeroWriteInternalEepromBandCode = False
	End Function
	
	Public Function DebugZeroWriteInternalEepromDestination() As Boolean
		Dim sendData(7) As Byte
		
		On Error GoTo Err_Func
		
		If SubPageReadMainEepRom(16, sendData) Then
			sendData(7) = &H0S
			If Not SubPageWriteMainEepRom(16, sendData) Then
				GoTo Err_Func
			End If
		End If
		
		DebugZeroWriteInternalEepromDestination = True
		Exit Function
		
Err_Func: 
		DebugZeroWriteInternalEepromDestination = False
	End Function
	
	Private Function is_OK_ComPort(ByVal strTmpPortName() As String, ByVal strRegValue() As String, ByRef pIndex As Integer) As Boolean
		Dim ret As Boolean
		Dim i As Integer
		Dim j As Integer
		
		On Error GoTo Err_Func
		
		ret = False
		
		' Scans in system-port order and stops at the first name equal to any registry entry. An
		' empty system list has a UBound of minus one, so nothing is scanned and False is
		' returned.
		For i = 0 To UBound(strTmpPortName)
			For j = 0 To UBound(strRegValue)
				
				If strTmpPortName(i) = strRegValue(j) Then
					ret = True
					pIndex = i
					
					is_OK_ComPort = ret
					Exit Function
				End If
				
			Next 
		Next 
		
		is_OK_ComPort = ret
		Exit Function
		
Err_Func: 
		
		is_OK_ComPort = False
		Exit Function
		
	End Function
	
	Public Function PrevInstance() As Boolean
        Dim sName As String = Process.GetCurrentProcess.ProcessName
        Dim Pro() As Process
        Dim Prev As Boolean

        Prev = False

        '同じプロセス名の列挙
        Pro = System.Diagnostics.Process.GetProcessesByName(sName)

        ' The current process is in the list itself, so a count above one means another copy with
        ' the same name is running.
        If Pro.Length > 1 Then
            Prev = True
        End If

        Return Prev

    End Function
End Module
