' Builds the text and icon for one numbered message and shows it in a message box titled with the
' main form's caption, returning the button the user pressed. Each message id selects a fixed
' text. A few texts also add the target name chosen by DEF_TARGET, or the current destination and
' COM port held in shared fields.
Option Strict Off
Option Explicit On

Module modMsg
	''' <summary>
	''' Returns the MsgBoxResult as a Short, which Option Strict Off allows without a cast. An
	''' intMsg that matches no Case leaves msgBuff empty and msgStyle at zero, so an empty box with
	''' only an OK button appears.
	''' </summary>
	Public Function SubMsg(ByRef intMsg As Short, ByRef strMsg As String) As Short
		Dim msgBuff As String
		Dim msgStyle As MsgBoxStyle
		Dim msgTitle As String
		
		msgBuff = ""
		
		On Error GoTo ErrChk

		' Read before the Select so that every message, error or not, carries the form's caption
		' as its title.
		msgTitle = FrmMain.Text
		
		Select Case intMsg
            ' The completion cases differ only in their text, and each uses the information icon.
            Case MSG_COMPLETE_DWT_B01
                msgBuff = "Firmware of DWT-B01 was updated in 1.21." & vbCrLf
                msgBuff = msgBuff & "Please confirm a version from a VERSION menu of DWT-B01."
                msgStyle = MsgBoxStyle.Information Or MsgBoxStyle.OkOnly

            Case MSG_COMPLETE_DWR_S01D
                msgBuff = "Firmware of DWR-S01D was updated in 1.10." & vbCrLf
                msgBuff = msgBuff & "Please confirm a version from a VERSION menu of DWR-S01D."
                msgStyle = MsgBoxStyle.Information Or MsgBoxStyle.OkOnly

            Case MSG_COMPLETE_DWT_P01
                msgBuff = "Firmware of DWT-P01 was updated in 1.21." & vbCrLf
                msgBuff = msgBuff & "Please confirm a version from a VERSION menu of DWT-P01."
                msgStyle = MsgBoxStyle.Information Or MsgBoxStyle.OkOnly

            Case MSG_COMPLETE_DWM_01
                msgBuff = "Firmware of DWM-01 was updated in 1.21." & vbCrLf
                msgBuff = msgBuff & "Please confirm a version from a VERSION menu of DWM-01."
                msgStyle = MsgBoxStyle.Information Or MsgBoxStyle.OkOnly

            Case MSG_COMPLETE_DWT_B01_E
                msgBuff = "Firmware of DWT-B01 was updated in 2.11." & vbCrLf
                msgBuff = msgBuff & "Please confirm a version from a VERSION menu of DWT-B01."
                msgStyle = MsgBoxStyle.Information Or MsgBoxStyle.OkOnly

            Case MSG_COMPLETE_DWT_P01_E
                msgBuff = "Firmware of DWT-P01 was updated in 2.11." & vbCrLf
                msgBuff = msgBuff & "Please confirm a version from a VERSION menu of DWT-P01."
                msgStyle = MsgBoxStyle.Information Or MsgBoxStyle.OkOnly

            Case MSG_VERSION
                ' The selector is the constant DEF_TARGET, so only the TARGET_DWM_01 text is ever
                ' used. The same holds for every Select Case DEF_TARGET below.
                Select Case DEF_TARGET
                    Case TARGET_DWT_B01
                        msgBuff = "Version 1.21 Updater for DWT-B01 Version 1.XX unit." & vbCrLf & vbCrLf
                        msgBuff = msgBuff & "                               and" & vbCrLf & vbCrLf
                        msgBuff = msgBuff & "Version 2.11 Updater for DWT-B01 Version 2.XX unit."
                    Case TARGET_DWR_S01D
                        msgBuff = "DWR-S01D Version 1.10 Updater"
                    Case TARGET_DWT_P01
                        msgBuff = "Version 1.21 Updater for DWT-P01 Version 1.XX unit." & vbCrLf & vbCrLf
                        msgBuff = msgBuff & "                               and" & vbCrLf & vbCrLf
                        msgBuff = msgBuff & "Version 2.11 Updater for DWT-P01 Version 2.XX unit."
                    Case TARGET_DWM_01
                        msgBuff = "DWM-01 Version 1.21 Updater"
                End Select
                ' The version box gets no icon because OkOnly is zero and nothing else is ORed in.
                msgStyle = MsgBoxStyle.OkOnly

            Case MSG_ERR_CONNECT
                msgBuff = "Please identify connection between "
                Select Case DEF_TARGET
                    Case TARGET_DWT_B01
                        msgBuff = msgBuff & "DWT-B01"
                    Case TARGET_DWR_S01D
                        msgBuff = msgBuff & "DWR-S01D"
                    Case TARGET_DWT_P01
                        msgBuff = msgBuff & "DWT-P01"
                    Case TARGET_DWM_01
                        msgBuff = msgBuff & "DWM-01"
                End Select
                ' The error texts add the Critical icon, and vbCrLf puts the driver hint on a
                ' second line.
                msgBuff = msgBuff & " and PC." & vbCrLf
                msgBuff = msgBuff & "Or please install USB driver."
                msgStyle = MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly

            Case MSG_ERR_DESTINATION
                msgBuff = "Unknown destination was detected."
                msgStyle = MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly

            Case MSG_ERR_UPDATE
                msgBuff = "An error occurred during update. After rebooting "
                Select Case DEF_TARGET
                    Case TARGET_DWT_B01
                        msgBuff = msgBuff & "DWT-B01"
                    Case TARGET_DWR_S01D
                        msgBuff = msgBuff & "DWR-S01D"
                    Case TARGET_DWT_P01
                        msgBuff = msgBuff & "DWT-P01"
                    Case TARGET_DWM_01
                        msgBuff = msgBuff & "DWM-01"
                End Select
                msgBuff = msgBuff & ", please update it again."
                msgStyle = MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly

            Case MSG_VERSION_DETAIL
                Select Case DEF_TARGET
                    Case TARGET_DWT_B01
                        msgBuff = "DWT-B01 Version 1.21/2.11 Updater" & vbCrLf & vbCrLf
                    Case TARGET_DWR_S01D
                        msgBuff = "DWR-S01D Version 1.10 Updater" & vbCrLf & vbCrLf
                    Case TARGET_DWT_P01
                        msgBuff = "DWT-P01 Version 1.21/2.11 Updater" & vbCrLf & vbCrLf
                    Case TARGET_DWM_01
                        msgBuff = "DWM-01 Version 1.21 Updater" & vbCrLf & vbCrLf
                End Select

                ' Appends the GUI version and date constants and the destination held in
                ' strSelectDestination, each followed by a blank line. An empty destination leaves
                ' nothing after its label.
                msgBuff = msgBuff & "GUI Version: " & STR_GUI_VERSION & vbCrLf & vbCrLf
                msgBuff = msgBuff & "Date: " & STR_VER_DATE & vbCrLf & vbCrLf
                msgBuff = msgBuff & "Destination: " & strSelectDestination & vbCrLf & vbCrLf
                msgBuff = msgBuff & "COM Port: "
                ' An empty strSelectComPort is shown as the word Nothing, so the line has a value
                ' even before any port has been detected.
                If strSelectComPort <> "" Then
                    msgBuff = msgBuff & strSelectComPort
                Else
                    msgBuff = msgBuff & "Nothing"
                End If

                msgStyle = MsgBoxStyle.OkOnly
        End Select
		
		' MsgBox blocks until the user closes the box, so the caller resumes only after the
		' message is dismissed.
		SubMsg = MsgBox(msgBuff, msgStyle, msgTitle)
		
		Exit Function
' Reached only through On Error. SubMsg keeps its default of zero, which matches no MsgBoxResult
' value, so a caller can tell that no box was shown.
ErrChk: 
		
	End Function
End Module
