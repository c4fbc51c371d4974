Option Strict Off
Option Explicit On

Module modSystem
	'　設定ソフト全体にかかわる初期化処理
	Public Sub InitSystem()
		
		'　デフォルト　ターゲットの設定
		InitDefaultTarget()
		
	End Sub
	
	Public Sub InitDefaultTarget()
		
		' DEF_TARGET is fixed, so TmpTarget is always TARGET_DWM_01 and the other branches never
		' run.
		Select Case DEF_TARGET
			Case TARGET_DWT_B01
				modDefine.TmpTarget = TARGET_DWT_B01_E
				
			Case TARGET_DWR_S01D
				modDefine.TmpTarget = TARGET_DWR_S01D
				
			Case TARGET_DWT_P01
				modDefine.TmpTarget = TARGET_DWT_P01_E
				
			Case TARGET_DWM_01
				modDefine.TmpTarget = TARGET_DWM_01
				
		End Select
	End Sub
	
End Module
