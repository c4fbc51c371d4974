' Stand-in for the DWM-01 unit, which is not to be had here. It answers the updater's frames on its
' standard input and output; start.sh runs it under socat, which gives it a tty. It holds the
' unit's memories and changes them as the frames say, and records its tty in the registry where
' the updater looks for the unit, as Windows does for a plugged-in USB serial unit.
' Usage: Unit.exe TTY FACTORY.hex [--boot-loader]
'   FACTORY.hex: Intel HEX of the transmitter EEPROM's factory state.
'   --boot-loader: the main CPU starts in its boot loader, where the EEPROM group is refused.
Imports System.IO
Imports Microsoft.Win32

Module Unit
    Private Const ACK As Byte = &H41
    Private Const NAK As Byte = &H4E

    Private ReadOnly TxEeprom(MAX_V2_TX_EEPROM_SIZE) As Byte
    Private ReadOnly MainEeprom(&HFFF) As Byte
    Private ReadOnly MainFlash(MAIN_CPU_APL_SIZE_MAX * MAIN_CPU_PAGE_SIZE - 1) As Byte
    Private ReadOnly RmFlash(&HFFFF) As Byte
    Private BootLoader As Boolean

    Sub Main(ByVal args As String())
        For Each memory In {TxEeprom, MainEeprom, MainFlash, RmFlash}
            Blank(memory, 0, memory.Length)
        Next
        LoadHex(args(1))
        BootLoader = args.Contains("--boot-loader")
        Register(args(0))

        Dim input = Console.OpenStandardInput()
        Dim output = Console.OpenStandardOutput()
        Do
            ' Bytes before an STX are skipped.
            Dim stx = input.ReadByte()
            If stx < 0 Then Exit Do
            If stx <> &H2 Then Continue Do
            Dim head = Take(input, 4)
            ' The count covers group, command and the body; a body too short for its command is refused.
            Dim body = New MemoryStream(Take(input, Math.Max(head(0) * 256 + head(1) - 2, 0)))
            Dim reply As List(Of Byte)
            Try
                reply = Answer(body, head(2), head(3))
            Catch ex As EndOfStreamException
                reply = New List(Of Byte) From {NAK}
            End Try
            Dim frame = New Byte() {&H2, CByte(reply.Count \ 256), CByte(reply.Count Mod 256)}.Concat(reply).ToArray()
            output.Write(frame, 0, frame.Length)
            output.Flush()
        Loop
    End Sub

    Private Sub Blank(ByVal memory As Byte(), ByVal start As Integer, ByVal count As Integer)
        For i = start To start + count - 1
            memory(i) = &HFF
        Next
    End Sub

    Private Function Take(ByVal input As Stream, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        For i = 0 To count - 1
            Dim b = input.ReadByte()
            If b < 0 Then Throw New EndOfStreamException()
            data(i) = b
        Next
        Return data
    End Function

    ''' <summary>
    ''' Acts on one frame, whose body after group and command is input. Returns the status byte
    ''' and the data to send back.
    ''' </summary>
    Private Function Answer(ByVal input As Stream, ByVal group As Byte, ByVal command As Byte) As List(Of Byte)
        Dim reply As New List(Of Byte) From {ACK}
        Select Case group * 256 + command
            Case &H309 ' transmitter EEPROM: read 32, address high byte first
                Dim a = Take(input, 2)
                reply.AddRange(TxEeprom.Skip(a(0) * 256 + a(1)).Take(MAX_TX_EEPROM_PAGE))
            Case &H30A ' transmitter EEPROM: write 32
                Dim a = Take(input, 2 + MAX_TX_EEPROM_PAGE)
                If Not BootLoader Then Array.Copy(a, 2, TxEeprom, a(0) * 256 + a(1), MAX_TX_EEPROM_PAGE)
            Case &H307 ' main EEPROM: read 8, address low byte first
                Dim a = Take(input, 2)
                reply.AddRange(MainEeprom.Skip(a(1) * 256 + a(0)).Take(MAX_MAIN_EEPROM_PAGE))
            Case &H308 ' main EEPROM: write 8
                Dim a = Take(input, 2 + MAX_MAIN_EEPROM_PAGE)
                If Not BootLoader Then Array.Copy(a, 2, MainEeprom, a(1) * 256 + a(0), MAX_MAIN_EEPROM_PAGE)
            Case &H501 ' main CPU flash: erase the page; N when it was already blank
                Dim start = Address(Take(input, 3))
                If MainFlash.Skip(start).Take(MAIN_CPU_PAGE_SIZE).All(Function(b) b = &HFF) Then reply(0) = NAK
                Blank(MainFlash, start, MAIN_CPU_PAGE_SIZE)
            Case &H503 ' main CPU flash: write 256; a write clears bits only, as flash does
                Program(MainFlash, Take(input, 3 + MAIN_CPU_PAGE_SIZE))
            Case &H504 ' main CPU flash: read 256
                reply.AddRange(MainFlash.Skip(Address(Take(input, 3))).Take(MAIN_CPU_PAGE_SIZE))
            Case &H50C ' enter the boot loader
                BootLoader = True
            Case &H50B ' start the main program
                BootLoader = False
            Case &H200 ' RF remote CPU: flash type
            Case &H202 ' RF remote CPU: bulk erase
                Blank(RmFlash, 0, RmFlash.Length)
            Case &H203 ' RF remote CPU: write 256
                Program(RmFlash, Take(input, 3 + MAIN_CPU_PAGE_SIZE))
            Case Else
                reply(0) = NAK
        End Select
        ' In the boot loader the main program's EEPROM group is not served.
        If BootLoader And group = &H3 Then reply = New List(Of Byte) From {NAK}
        Return reply
    End Function

    Private Function Address(ByVal a As Byte()) As Integer
        Return (a(0) * 256 + a(1)) * 256 + a(2)
    End Function

    Private Sub Program(ByVal memory As Byte(), ByVal frame As Byte())
        Dim start = Address(frame)
        For i = 0 To MAIN_CPU_PAGE_SIZE - 1
            memory(start + i) = memory(start + i) And frame(3 + i)
        Next
    End Sub

    Private Sub LoadHex(ByVal path As String)
        For Each record In File.ReadAllLines(path)
            If record.Length < 11 OrElse record.Substring(7, 2) <> "00" Then Continue For
            Dim address = Convert.ToInt32(record.Substring(3, 4), 16)
            For i = 0 To Convert.ToInt32(record.Substring(1, 2), 16) - 1
                TxEeprom(address + i) = Convert.ToByte(record.Substring(9 + 2 * i, 2), 16)
            Next
        Next
    End Sub

    Private Sub Register(ByVal tty As String)
        Dim key = PATH_REG & PATH_DWM_01 & Path.GetFileName(tty)
        Using unit = Registry.LocalMachine.CreateSubKey(key)
            unit.SetValue(STR_DEVICE_DESC, STR_DEVICE_DESCRIPTOR_MIC)
        End Using
        Using parameters = Registry.LocalMachine.CreateSubKey(key & PATH_DEVICE_PARAM)
            parameters.SetValue(STR_PORTNAME, tty)
        End Using
    End Sub
End Module
