' Finds serial-port names for a target device in the local machine registry. GetRegistrySubKey
' appends a per-target suffix to the caller's path and lists the instance subkeys under it.
' GetRegistryValue takes that instance list, keeps the instances whose device description contains
' the target family's text, and reads their port names. Both report failure as False rather than
' raising.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32

Module modRegistry
	''' <summary>
	''' Fills pStrKey with the instance subkey names under the USB hardware key chosen by tmpTgt. A
	''' tmpTgt that is no TARGET_ value returns False and leaves pStrKey untouched.
	''' </summary>
	Public Function GetRegistrySubKey(ByVal tmpTgt As Short, ByVal path As String, ByRef pStrKey() As String) As Boolean
		Dim subKey As String
		Dim ret As Boolean
		Dim ipRegistry As RegistryKey
		
		ret = False
		
		On Error GoTo Err_Func
		
		subKey = path
		
		Select Case tmpTgt
			Case TARGET_DWT_B01
				ret = True
				subKey = subKey & PATH_DWT_B01
				
			Case TARGET_DWR_S01D
				ret = True
				subKey = subKey & PATH_DWR_S01D
				
			Case TARGET_DWT_P01
				ret = True
				subKey = subKey & PATH_DWT_P01
				
			Case TARGET_DWM_01
				ret = True
				subKey = subKey & PATH_DWM_01
				
			Case TARGET_DWT_B01_E
				ret = True
				subKey = subKey & PATH_DWT_B01_E

			Case TARGET_DWT_P01_E
				ret = True
				subKey = subKey & PATH_DWT_P01_E

			Case Else
				ret = False
				
		End Select

		If ret = True Then
			Dim data() As String
			
			' OpenSubKey opens the key read-only and returns Nothing for a missing key.
			' GetSubKeyNames on Nothing then raises, and Err_Func turns that into False with
			' pStrKey unchanged.
			ipRegistry = Registry.LocalMachine.OpenSubKey(subKey)
			
			data = ipRegistry.GetSubKeyNames()
			
			pStrKey = data
			
			ipRegistry.Close()
		End If
		
		GetRegistrySubKey = ret
		
		Exit Function
		
Err_Func: 
		
		GetRegistrySubKey = False
		Exit Function
	End Function
	
	Public Function GetRegistryValue(ByVal tmpTgt As Short, ByVal path As String, ByVal strKey() As String, ByRef pStrVal() As String) As Boolean
		Dim subKey As String
		Dim ret As Boolean
		Dim keyDeviceDescriptor As String
		Dim ipRegistry As RegistryKey
		
		Dim keyPortName As String
		Dim i As Integer
		
		' Sized to match strKey before anything can fail, so each index of pStrVal lines up with
		' the same index of strKey.
		ReDim pStrVal(UBound(strKey))
		
		ret = False
		
		On Error GoTo Err_Func
		
		subKey = path
		
		Select Case tmpTgt
			Case TARGET_DWT_B01
				ret = True
				subKey = subKey & PATH_DWT_B01
				
			Case TARGET_DWR_S01D
				ret = True
				subKey = subKey & PATH_DWR_S01D
				
			Case TARGET_DWT_P01
				ret = True
				subKey = subKey & PATH_DWT_P01
				
			Case TARGET_DWM_01
				ret = True
				subKey = subKey & PATH_DWM_01
				
			Case TARGET_DWT_B01_E
				ret = True
				subKey = subKey & PATH_DWT_B01_E

			Case TARGET_DWT_P01_E
				ret = True
				subKey = subKey & PATH_DWT_P01_E

			Case Else
				ret = False
				
		End Select

        For i = 0 To UBound(strKey)
            Dim tmpSubKey As String
            ' The instance name is appended with no separator added here.
            tmpSubKey = subKey & strKey(i)
            ipRegistry = Registry.LocalMachine.OpenSubKey(tmpSubKey)

            ' A missing description value gives Nothing, which makes is_OK_DeviceDescriptor raise
            ' internally and return False. That instance then gets an empty entry and the loop
            ' continues.
            keyDeviceDescriptor = CType(ipRegistry.GetValue(STR_DEVICE_DESC), String)
            ipRegistry.Close()

            ' Only matching instances have their port name read from the PATH_DEVICE_PARAM subkey.
            ' A missing subkey raises and ends the whole call with False, keeping only the entries
            ' filled so far.
            If is_OK_DeviceDescriptor(tmpTgt, keyDeviceDescriptor) = True Then
                tmpSubKey = tmpSubKey & PATH_DEVICE_PARAM
                ipRegistry = Registry.LocalMachine.OpenSubKey(tmpSubKey)
                keyPortName = CType(ipRegistry.GetValue(STR_PORTNAME), String)
                ipRegistry.Close()

                pStrVal(i) = keyPortName
            Else
                pStrVal(i) = ""
            End If
        Next
		
		GetRegistryValue = ret
		
		Exit Function
		
Err_Func: 
		
		GetRegistryValue = False
		Exit Function
		
	End Function
	
	''' <summary>
	''' Picks the expected description text for the target's family and tests whether the registry
	''' description contains it. Contains compares ordinally, so case must match exactly. An unknown
	''' target returns False.
	''' </summary>
	Private Function is_OK_DeviceDescriptor(ByVal tmpTgt As Short, ByVal strDeviceDescriptor As String) As Boolean
		
		Dim ret As Boolean
		Dim strPresetDeviceDescriptor As String

        strPresetDeviceDescriptor = ""
		ret = False
		
		On Error GoTo Err_Func
		
		Select Case tmpTgt
			
			' The transmitters share one description; the receiver and the microphone have
			' their own.
			Case TARGET_DWT_B01, TARGET_DWT_P01, TARGET_DWT_B01_E, TARGET_DWT_P01_E
				ret = True
				strPresetDeviceDescriptor = STR_DEVICE_DESCRIPTOR_TX
				
			Case TARGET_DWR_S01D
				ret = True
				strPresetDeviceDescriptor = STR_DEVICE_DESCRIPTOR_RX
				
			Case TARGET_DWM_01
				ret = True
				strPresetDeviceDescriptor = STR_DEVICE_DESCRIPTOR_MIC
				
			Case Else
				ret = False
		End Select
		
		If ret = True Then
            If strDeviceDescriptor.Contains(strPresetDeviceDescriptor) = False Then
                ret = False
            End If
        End If
		
		is_OK_DeviceDescriptor = ret
		
		Exit Function
		
Err_Func: 
		
		is_OK_DeviceDescriptor = False
		Exit Function
		
	End Function
	
End Module
