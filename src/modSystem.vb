Option Strict Off
Option Explicit On

Module modSystem
	'　設定ソフト全体にかかわる初期化処理
	Public Sub InitSystem()
		
		'　デフォルト　ターゲットの設定
		InitDefaultTarget()
		
	End Sub
	
	Public Sub InitDefaultTarget()
		
		Dim iTarget As Short
		
		' iTarget is fixed, so TmpTarget is always 4 and the other branches never run.
		iTarget = 4
		Select Case iTarget
			Case 1
				modDefine.TmpTarget = 5
				
			Case 2
				modDefine.TmpTarget = 2
				
			Case 3
				modDefine.TmpTarget = 6
				
			Case 4
				modDefine.TmpTarget = 4
				
		End Select
	End Sub
	
End Module
