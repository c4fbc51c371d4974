' Thin wrappers that drive the main form's update progress bar and its status label, so other
' modules change them without touching FrmMain's controls directly.
Option Strict Off
Option Explicit On

Module modProgressBar
	''' <summary>
	''' Resets the bar to zero and hides it, leaving its current style in place.
	''' </summary>
	Public Sub InitProgressBar()
		FrmMain.PrgBarUpdate.Value = 0
		FrmMain.PrgBarUpdate.Visible = False
	End Sub
	
	''' <summary>
	''' STYLE_BLOCKS, STYLE_CONTINUOUS and STYLE_MARQUEE pick the bar's style. Any other value
	''' leaves the style unchanged.
	''' </summary>
	Public Sub ControlBarStyleProgressBar(ByVal style As Integer)
		Select Case style
			Case STYLE_BLOCKS
				FrmMain.PrgBarUpdate.Style = System.Windows.Forms.ProgressBarStyle.Blocks
			Case STYLE_CONTINUOUS
				FrmMain.PrgBarUpdate.Style = System.Windows.Forms.ProgressBarStyle.Continuous
			Case STYLE_MARQUEE
				FrmMain.PrgBarUpdate.Style = System.Windows.Forms.ProgressBarStyle.Marquee
		End Select
	End Sub
	
	Public Sub ControlVisibleProgressBar(ByVal bVisible As Boolean)
		FrmMain.PrgBarUpdate.Visible = bVisible
	End Sub
	
	''' <summary>
	''' ProgressBar.Value throws ArgumentOutOfRangeException for a value outside Minimum to Maximum,
	''' and nothing here catches it.
	''' </summary>
	Public Sub SetProgressBarValue(ByVal val As Integer)
		FrmMain.PrgBarUpdate.Value = val
	End Sub
	
	Public Sub InitProgressBarMsg()
		FrmMain.LblProgress.Text = ""
	End Sub
	
	Public Sub PutProgressBarMsg(ByVal strMsg As String)
		FrmMain.LblProgress.Text = strMsg
	End Sub
End Module
