Imports System.IO
Imports Xunit

''' <summary>
''' Starts the built program as the start script does, through the copy of mono named
''' DWM01Updater beside it, and drives its window with xdotool.
''' </summary>
Public Class ProgramTests
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    Private Shared Function StartProgram() As Process
        Return Process.Start(New ProcessStartInfo(Path.Combine(Folder, "DWM01Updater"), "DWM01Updater.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False})
    End Function

    Private Shared Function Xdotool(ByVal args As String) As String
        Using p = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            If Not p.WaitForExit(30000) Then p.Kill()
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    Private Shared Function WindowShown() As String
        Dim window = Xdotool("search --sync --onlyvisible --name ""^DWM-01 Updater$""").Trim()
        Assert.NotEqual("", window)
        Return window
    End Function

    <Fact>
    Public Sub SecondStartClosesAtOnceWhileTheFirstStays()
        Using first = StartProgram()
            Try
                WindowShown()
                Using second = StartProgram()
                    Assert.True(second.WaitForExit(10000))
                End Using
                Threading.Thread.Sleep(500)
                Assert.False(first.HasExited)
            Finally
                If Not first.HasExited Then first.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgram()
        Using program = StartProgram()
            Try
                Dim window = WindowShown()
                ' Exit sits at the lower right of the window. A click that comes before the window
                ' takes input is lost, so it is clicked again until the program ends.
                For i = 1 To 10
                    Dim size = Xdotool("getwindowgeometry --shell " & window).Split(vbLf).Where(Function(l) l.StartsWith("WIDTH=") Or l.StartsWith("HEIGHT=")).Select(Function(l) CInt(l.Split("="c)(1))).ToArray()
                    Xdotool(String.Format("mousemove --window {0} {1} {2} click 1", window, size(0) * 3 \ 4, size(1) - 6))
                    If program.WaitForExit(1000) Then Exit For
                Next
                Assert.True(program.HasExited)
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub
End Class
