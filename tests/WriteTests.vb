Imports System.IO
Imports DWM_01_Updater
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Clicks Write with the unit's stand-in started on a tty, as the README says, and reads the
''' message box the update ends in.
''' </summary>
Public Class WriteTests
    ''' <summary>
    ''' The device process registers under the file name of its tty, so with this path its key ends
    ''' in "ttyUSB0" and matches Unit.
    ''' </summary>
    Private Const Tty As String = "/dev/ttyUSB0"
    Private Const Unit As String = PATH_REG & PATH_DWM_01 & "ttyUSB0"
    ''' <summary>
    ''' Four folders up from the test output is taken as the root that holds stubs/device.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Private Shared ReadOnly Updated As String = "Firmware of DWM-01 was updated in 1.21." & vbCrLf & "Please confirm a version from a VERSION menu of DWM-01."
    Private Shared ReadOnly Failed As String = "An error occurred during update. After rebooting DWM-01, please update it again."

    ''' <summary>Runs the command until the job is done, with a tty at Tty registered for the unit.</summary>
    Private Shared Function WithUnit(ByVal command As String, ByVal job As Action, Optional ByVal register As Boolean = False) As List(Of String)
        ' Every registered unit is cleared first, so only the tty this run brings up can be found;
        ' False lets the delete pass when nothing is there.
        Registry.LocalMachine.DeleteSubKeyTree(PATH_REG & PATH_DWM_01, False)
        ' A command that registers nothing itself, such as the bare socat of SilentTtyEndsIn102,
        ' needs register True so Write still finds a port.
        If register Then
            Registry.LocalMachine.CreateSubKey(Unit).SetValue(STR_DEVICE_DESC, STR_DEVICE_DESCRIPTOR_MIC)
            Registry.LocalMachine.CreateSubKey(Unit & PATH_DEVICE_PARAM).SetValue(STR_PORTNAME, Tty)
        End If
        ' exec makes bash replace itself with the command, so socat.Id is the command's own
        ' process and the kill in the Finally reaches it.
        Dim socat = Process.Start(New ProcessStartInfo("bash", "-c 'exec " & command & "'") With {.UseShellExecute = False})
        Try
            Dim ready = Stopwatch.StartNew()
            ' Write is clicked only once both the tty link and the port entry exist; past 60
            ' seconds of 200 ms polls the assert fails the test.
            Do Until File.Exists(Tty) AndAlso Registry.LocalMachine.OpenSubKey(Unit & PATH_DEVICE_PARAM) IsNot Nothing
                Assert.True(ready.Elapsed.TotalSeconds < 60, "the tty was not registered")
                Threading.Thread.Sleep(200)
            Loop
            Return Boxes(job)
        Finally
            ' The process is killed by id and waited for, so the next test does not start another
            ' one on the same tty path while this one runs.
            Process.Start("kill", socat.Id.ToString()).WaitForExit()
            socat.WaitForExit()
        End Try
    End Function

    ''' <summary>
    ''' The options are passed through to the device, as --boot-loader is in
    ''' UnitInItsBootLoaderIsRewrittenFirst.
    ''' </summary>
    Private Shared Function StartUnit(ByVal hex As String, Optional ByVal options As String = "") As String
        Return String.Format("{0}/stubs/device/start.sh {1} {2} {3}", Root, Tty, hex, options)
    End Function

    Private Shared Function Factory() As String
        Return Root & "/stubs/device/factory.hex"
    End Function

    ''' <summary>Reads the transmitter EEPROM pages of a channel plan back from the unit.</summary>
    Private Shared Sub AssertUnitHoldsPlan(ByVal plan As Integer)
        ' The 32-byte read-back needs its own port opening, and the port is closed again so the
        ' next Write can open it.
        Assert.True(modFile.Read_Resource_Channel_Plan(TARGET_DWM_01, plan))
        Assert.True(modSerialPort.PortOpen(ParityNONE, 1))
        For Each page In Eeprom
            Dim data(31) As Byte
            Assert.True(modCommand.SubPageReadTXEepRom(TARGET_DWM_01, page.PageStartAddress, data))
            Assert.Equal(page.data.Select(Function(b) CByte(b)), data)
        Next
        modSerialPort.PortClose()
    End Sub

    Private Shared Function MainEepromByte(ByVal address As Integer) As Byte
        ' Main EEPROM reads come in pages of 8, and only byte 0, the one at the given address, is
        ' returned.
        Dim data(7) As Byte
        Assert.True(modSerialPort.PortOpen(ParityNONE, 1))
        Assert.True(modCommand.SubPageReadMainEepRom(address, data))
        modSerialPort.PortClose()
        Return data(0)
    End Function

    <Fact>
    Public Sub UpdateWritesThePlanOnceAndEndsIn113()
        Dim steps As New List(Of String)
        Dim texts = WithUnit(StartUnit(Factory()),
            Sub()
                ' Every progress label text is recorded, so the steps the update went through can
                ' be checked after each click.
                AddHandler Main.LblProgress.TextChanged, Sub() steps.Add(Main.LblProgress.Text)
                Main.BtnWrite.PerformClick()
                AssertUnitHoldsPlan(TYPE_CH_PLAN_CE3338)
                Assert.Contains("Channel plan update :" & vbCrLf & "Writing new data ...", steps)
                ' The same plan is not written again, and a band code that differs from the main
                ' EEPROM's copy is marked there with 0xFF.
                Assert.True(modSerialPort.PortOpen(ParityNONE, 1) And modSub.DebugZeroWriteInternalEepromBandCode())
                modSerialPort.PortClose()
                ' After the debug write, byte 24 reads 0; after the second Write it must read
                ' 0xFF.
                Assert.Equal(0, MainEepromByte(24))
                steps.Clear()
                Main.BtnWrite.PerformClick()
                Assert.DoesNotContain("Channel plan update :" & vbCrLf & "Writing new data ...", steps)
                Assert.Contains("MAIN CPU Update :" & vbCrLf & "Writing new data ...", steps)
                Assert.Equal(&HFF, MainEepromByte(24))
            End Sub)
        ' Each of the two Write clicks must end in the updated box.
        Assert.Equal({Updated, Updated}, texts)
    End Sub

    <Fact>
    Public Sub UnknownDestinationEndsIn101()
        Dim hex = Path.GetTempFileName()
        ' An EEPROM image holding only these two data records; the rest of the unit's EEPROM stays
        ' 0xFF, and the update must stop in the unknown-destination box.
        File.WriteAllText(hex, ":05020000012002400294" & vbCrLf & ":02022000016378" & vbCrLf & ":00000001FF" & vbCrLf)
        Dim texts = WithUnit(StartUnit(hex), Sub() Main.BtnWrite.PerformClick())
        File.Delete(hex)
        Assert.Equal({"Unknown destination was detected."}, texts)
    End Sub

    <Fact>
    Public Sub UnitInItsBootLoaderIsRewrittenFirst()
        Dim steps As New List(Of String)
        ' In its boot loader the unit refuses every EEPROM command, so Write can reach the plan
        ' only after starting the main program.
        Dim texts = WithUnit(StartUnit(Factory(), "--boot-loader"),
            Sub()
                AddHandler Main.LblProgress.TextChanged, Sub() steps.Add(Main.LblProgress.Text)
                Main.BtnWrite.PerformClick()
                AssertUnitHoldsPlan(TYPE_CH_PLAN_CE3338)
            End Sub)
        Assert.Equal({Updated}, texts)
        ' The main CPU is written before the channel plan, and again after it.
        Dim first = steps.IndexOf("MAIN CPU Update :" & vbCrLf & "Writing new data ...")
        ' The lower bound 0 also checks that the step was found, since IndexOf gives -1 when it is
        ' absent.
        Assert.InRange(first, 0, steps.IndexOf("Channel plan update :" & vbCrLf & "Reading data ..."))
        Assert.Contains("MAIN CPU Update :" & vbCrLf & "Writing new data ...", steps.Skip(first + 1))
    End Sub

    <Fact>
    Public Sub SilentTtyEndsIn102()
        ' This tty takes every byte written to it and never answers, so the update must end in the
        ' failure box.
        Dim texts = WithUnit("socat pty,raw,echo=0,link=" & Tty & " SYSTEM:""cat >/dev/null""", Sub() Main.BtnWrite.PerformClick(), True)
        Assert.Equal({Failed}, texts)
    End Sub
End Class
