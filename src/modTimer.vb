' Sets the COM-port wait and timeout timer intervals, in milliseconds.
Option Strict Off
Option Explicit On

Module modTimer
	Public Sub InitTimer()
		
		With FrmMain.TimComportWait
            .Interval = 100
		End With
		
		With FrmMain.TimTimeout
			.Interval = 500
		End With
		
	End Sub
End Module
