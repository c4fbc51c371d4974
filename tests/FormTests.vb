Imports DWM_01_Updater
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Each test runs its job through Boxes and checks the form's state inside the job or the message
''' box texts Boxes returns, so a failed assertion inside the job reaches xUnit wrapped in an
''' exception.
''' </summary>
Public Class FormTests
    <Fact>
    Public Sub StartShowsTheIdleWindow()
        Boxes(Sub()
                  Assert.Equal("DWM-01 Updater", Main.Text)
                  Assert.True(Main.BtnWrite.Visible And Main.BtnExit.Visible)
                  Assert.False(Main.PrgBarUpdate.Visible)
                  Assert.Equal("", Main.LblProgress.Text)
                  Assert.Equal("GUI Version", Main.VersionToolStripMenuItem.DropDownItems(0).Text)
              End Sub)
    End Sub

    <Fact>
    Public Sub GuiVersionShowsMessage11()
        Dim texts = Boxes(Sub() Main.GUIVersionToolStripMenuItem.PerformClick())
        Assert.Equal({"DWM-01 Version 1.21 Updater"}, texts)
    End Sub

    <Fact>
    Public Sub CtrlAndDoubleClickOnTheLabelShowsMessage103()
        ' An empty port and the destination "Nothing" are what the box's last two lines report, as
        ' "Destination: Nothing" and "COM Port: Nothing".
        modDefine.strSelectComPort = ""
        modDefine.strSelectDestination = "Nothing"
        Dim texts = Boxes(Sub()
                              ' The double click comes once before and once after the Ctrl
                              ' key-down, and exactly one box is expected, so the double click
                              ' without Ctrl must open none.
                              Raise(Main.LblProgress, "OnDoubleClick", EventArgs.Empty)
                              Raise(Main, "OnKeyDown", New KeyEventArgs(Keys.ControlKey Or Keys.Control))
                              Raise(Main.LblProgress, "OnDoubleClick", EventArgs.Empty)
                          End Sub)
        Assert.Equal(1, texts.Count)
        Assert.StartsWith("DWM-01 Version 1.21 Updater" & vbCrLf & vbCrLf & "GUI Version: 1.01" & vbCrLf & vbCrLf & "Date: 120529A", texts(0))
        Assert.EndsWith("Destination: Nothing" & vbCrLf & vbCrLf & "COM Port: Nothing", texts(0))
    End Sub

    <Fact>
    Public Sub WriteWithNoUnitShowsMessage100()
        ' The False lets the delete pass when the key tree is already absent, so Write finds no
        ' registered unit whatever earlier tests left.
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Enum\USB\Vid_054c&Pid_03f5", False)
        Dim texts = Boxes(Sub()
                              Main.BtnWrite.PerformClick()
                              ' This runs after the no-unit box, so Write and Exit must be visible
                              ' again for the form to count as idle.
                              Assert.True(Main.BtnWrite.Visible And Main.BtnExit.Visible)
                          End Sub)
        Assert.Equal({"Please identify connection between DWM-01 and PC." & vbCrLf & "Or please install USB driver."}, texts)
    End Sub
End Class
