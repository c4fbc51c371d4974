Option Strict Off
Option Explicit On

Module modButton
	
	Public Sub InitButton()
		With FrmMain
			.BtnWrite.Visible = True
			.BtnExit.Visible = True
		End With
	End Sub
	
	Public Sub ControlEnabledButton(ByVal bWrite As Boolean, ByVal bExit As Boolean)
		With FrmMain
			.BtnWrite.Enabled = bWrite
			.BtnExit.Enabled = bExit
		End With
	End Sub
	
	Public Sub ControlVisibleButton(ByVal bWrite As Boolean, ByVal bExit As Boolean)
		With FrmMain
			.BtnWrite.Visible = bWrite
			.BtnExit.Visible = bExit
		End With
	End Sub
	
	Public Sub Btn_Write_Job()
		Dim lRet As Short
		Dim strAvailableComPort As String
        Dim strDestination As String
		Dim intDestination() As Integer
		Dim bDetectComplete As Boolean
		Dim j As Integer
		
		lRet = 0
		strAvailableComPort = ""
		strDestination = ""
		ReDim intDestination(0)
		bDetectComplete = False
		
		' Any runtime error reports 102, the update error, through ErrorOfProcess.
		On Error GoTo ErrorOfProcess
		
		'(1)Clear messages in the text box.
		InitDefaultTarget()
		
		'(2)Disable buttons.
		ControlVisibleButton(False, False)
		ControlVisibleProgressBar(True)
		
		'(4)Detect a serial port to connect to MAIN CPU.
		ControlBarStyleProgressBar(STYLE_MARQUEE)
		PutProgressBarMsg("Now connecting...")
		'for MP-01X RS232 -> USB
		If (TmpTarget = TARGET_DWT_B01_E) Or (TmpTarget = TARGET_DWT_P01_E) Then
			For j = 0 To 1
				If PortDetectJob(TmpTarget, strAvailableComPort) Then
					strSelectComPort = strAvailableComPort
					bDetectComplete = True
					Exit For
				Else
					Select Case TmpTarget
						Case TARGET_DWT_B01_E
							TmpTarget = TARGET_DWT_B01
						Case TARGET_DWT_P01_E
							TmpTarget = TARGET_DWT_P01
					End Select
				End If
			Next 
		Else
			If PortDetectJob(TmpTarget, strAvailableComPort) Then
				strSelectComPort = strAvailableComPort
				bDetectComplete = True
			End If
		End If
		
		If bDetectComplete Then
			' TargetType is set only after a port is found, so it may hold the fallback target
			' rather than the one first chosen.
			TargetType = TmpTarget
		Else
			lRet = MSG_ERR_CONNECT
			GoTo EndOfProcess
		End If
		ControlBarStyleProgressBar(STYLE_BLOCKS)
		
		'(5)Read packet of particular address with Fast Boot Command.
		If GetDestination(strAvailableComPort, intDestination) Then
			If CheckDestination(strAvailableComPort, intDestination, strDestination) Then
                strSelectDestination = strDestination
			Else 
                ' The text "Nothing" marks that no valid destination was read.
                strSelectDestination = "Nothing"
				lRet = MSG_ERR_DESTINATION
				GoTo EndOfProcess
			End If
		Else 'Resend Fast Boot Command
			'Clear all buffer into serial port.
			PortClose()
			' If the first destination read fails, the main CPU is rewritten and the read is tried
			' once more. A second failure reports 102.
			If Not ReWrite_MainCPU(TargetType) Then
				lRet = MSG_ERR_UPDATE
				GoTo EndOfProcess
			End If
			If GetDestination(strAvailableComPort, intDestination) Then
				If CheckDestination(strAvailableComPort, intDestination, strDestination) Then
                    strSelectDestination = strDestination
				Else 
                    strSelectDestination = "Nothing"
					lRet = MSG_ERR_DESTINATION
					GoTo EndOfProcess
				End If
			Else
				lRet = MSG_ERR_UPDATE
				GoTo EndOfProcess
			End If
		End If
		
		'(8)Write FPGA image where the  main CPU belongs to.
		'(9)Write RE CPU image.
		'(10)Reset MAIN CPU.
		'(11)Send complete message.
		'Clear all buffer into serial port.
		PortClose()
		If Not SubWriteChannelPlan(TargetType, lRet, strSelectDestination) Then
			lRet = MSG_ERR_UPDATE
			GoTo EndOfProcess
		End If
		
		Select Case TargetType
			Case TARGET_DWT_B01, TARGET_DWT_P01, TARGET_DWM_01, TARGET_DWT_B01_E, TARGET_DWT_P01_E
				' TARGET_DWR_S01D skips the band code and destination check.
				If Not Check_BandcodeAndDestination(TargetType) Then
					lRet = MSG_ERR_UPDATE
					GoTo EndOfProcess
				End If
		End Select
		
        ' Steps run in order: main CPU, FPGA (DWT-B01, DWR-S01D and DWT-P01 only), remote CPU,
        ' then reset. The first failure skips the rest and reports 102.
        If Not SubWriteMainCPU(TargetType, lRet) Then
            lRet = MSG_ERR_UPDATE
        ElseIf ((TargetType = TARGET_DWT_B01) Or _
            (TargetType = TARGET_DWT_P01) Or _
            (TargetType = TARGET_DWR_S01D)) AndAlso Not SubWriteFPGA(lRet) Then
            lRet = MSG_ERR_UPDATE
        ElseIf Not SubWriteRmCPU(TargetType, lRet) Then
            lRet = MSG_ERR_UPDATE
        ElseIf Not SubResetMainCPU(lRet) Then
            lRet = MSG_ERR_UPDATE
        Else
            ControlVisibleProgressBar(False)
            SetProgressBarValue(0)
            ControlVisibleButton(True, True)
            PutProgressBarMsg("")
            Select Case TargetType
                Case TARGET_DWT_B01
                    SubMsg(MSG_COMPLETE_DWT_B01, "")
                Case TARGET_DWR_S01D
                    SubMsg(MSG_COMPLETE_DWR_S01D, "")
                Case TARGET_DWT_P01
                    SubMsg(MSG_COMPLETE_DWT_P01, "")
                Case TARGET_DWM_01
                    SubMsg(MSG_COMPLETE_DWM_01, "")
                Case TARGET_DWT_B01_E
                    SubMsg(MSG_COMPLETE_DWT_B01_E, "")
                Case TARGET_DWT_P01_E
                    SubMsg(MSG_COMPLETE_DWT_P01_E, "")
            End Select
            ' On success this exit skips the error cleanup and shows messages 110 to 115 by target
            ' instead.
            Exit Sub
        End If
		
EndOfProcess: 
		'Clear all buffer into serial port.
		PortClose()
		ControlVisibleProgressBar(False)
		ControlVisibleButton(True, True)
		PutProgressBarMsg("")
		SubMsg(lRet, "")
		Exit Sub

ErrorOfProcess:
		lRet = MSG_ERR_UPDATE
		GoTo EndOfProcess
	End Sub
	
	Public Sub Btn_Exit_Job()
		FrmMain.Close()
		End
	End Sub
End Module
