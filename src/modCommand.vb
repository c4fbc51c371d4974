' Drives firmware and settings updates over FrmMain.SerialPort1. It reads and writes EEPROM pages,
' rewrites a channel plan only when the device differs from the resource data, and reflashes the
' FPGA, RM CPU and main CPU images page by page. Each exchange builds a byte frame starting 0x02,
' clears RxBuffer, resets RxReceivedIndex and ReadRequestByteCount, and hands the frame to
' fncSendBinary or, for a main CPU page erase, fncSendBinary_erasePage. Those routines write the
' frame and run DoEvents until ComStatus shows ACK, NAK or a timeout, and reply data is then read
' from RxBuffer at index 4 onward. The public Sub* routines set pErrCode before each stage, so a
' False result names the stage that stopped them.
Option Strict Off
Option Explicit On
Module modCommand
    ''' <summary>
    ''' Outcome of a single erase exchange. ACK and NAK come from the reply's status byte, TIMEOUT
    ''' from ComStatus, and NG from any other status or a raised error. Only fncSendBinary_erasePage
    ''' and its caller use it, so a NAK can be told apart from a lost reply.
    ''' </summary>
    Private Enum E_RCV As Short
        ACK = 0
        NAK = 1
        TIMEOUT = 2
        NG = 3
    End Enum


    ''' <summary>
    ''' Reads 32 bytes at a transmitter EEPROM address. TARGET_DWR_S01D uses command 0x1D and the
    ''' other targets 0x09. Any other type returns False without sending. pData must hold at least
    ''' 32 bytes.
    ''' </summary>
    Public Function SubPageReadTXEepRom(ByVal type As Integer, ByVal readAdr As Integer, ByRef pData() As Byte) As Boolean

        Dim snd(6) As Byte
        Dim i As Integer
        Dim cnvWork(1) As Byte

        ' False is set first, so every Exit Function and the empty handler return False unless the
        ' copy below completes.
        SubPageReadTXEepRom = False

        On Error GoTo ErrHandl

        ' Bytes 1 and 2 equal the count of bytes after them, 0x0004 for this seven-byte frame.
        ' This is the same layout fncSendBinary reads from replies.
        snd(0) = &H2
        snd(1) = 0
        snd(2) = &H4
        snd(3) = &H3

        Select Case type
            Case TARGET_DWT_B01, TARGET_DWT_P01, TARGET_DWM_01, TARGET_DWT_B01_E, TARGET_DWT_P01_E
                snd(4) = CMD_TX_READ_EEPROM_PAGE
            Case TARGET_DWR_S01D
                snd(4) = CMD_RX1_READ_EEPROM_PAGE
            Case Else
                SubPageReadTXEepRom = False
                Exit Function
        End Select
        ' The address goes out high byte first. Example: readAdr 0x0180 gives 0x01 then 0x80. A
        ' readAdr above 0xFFFF or below 0 makes CByte raise an error, and the handler returns the
        ' False set above.
        cnvWork(0) = CByte(readAdr \ 256)
        cnvWork(1) = CByte(readAdr Mod 256)
        snd(5) = cnvWork(0)
        snd(6) = cnvWork(1)

        ' Zeroing the whole buffer keeps bytes of an earlier, longer reply from being read as this
        ' reply's data.
        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next

        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1

        ' On RCV_FAIL the port is closed here, so it must be opened again before the next
        ' exchange.
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            SubPageReadTXEepRom = False
            Exit Function
        Else
            ' In the reply, indexes 0 to 2 are the header whose bytes 1 and 2 give the length, and
            ' index 3 is the ACK byte, so data starts at index 4. Here 32 bytes are taken.
            For i = 0 To 31
                pData(i) = RxBuffer(4 + i)
            Next
            SubPageReadTXEepRom = True
        End If

        Exit Function
ErrHandl:

    End Function

    ''' <summary>
    ''' Reads 8 bytes of the main EEPROM at readAdr into pData, which must hold at least 8 bytes. It
    ''' uses the same frame and failure handling as the transmitter read, but with a fixed command
    ''' and the address sent low byte first.
    ''' </summary>
    Public Function SubPageReadMainEepRom(ByVal readAdr As Integer, ByRef pData() As Byte) As Boolean

        Dim snd(6) As Byte
        Dim i As Integer
        Dim cnvWork(1) As Byte

        SubPageReadMainEepRom = False

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = 0
        snd(2) = &H4
        snd(3) = &H3
        snd(4) = CMD_READ_MAIN_EEPROM_PAGE
        ' Unlike the transmitter read, the low byte goes first: readAdr 0x0180 is sent as 0x80
        ' then 0x01.
        cnvWork(0) = CByte(readAdr \ 256)
        cnvWork(1) = CByte(readAdr Mod 256)
        snd(5) = cnvWork(1)
        snd(6) = cnvWork(0)

        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next

        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1

        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            SubPageReadMainEepRom = False
            Exit Function
        Else
            ' Only 8 bytes are copied, RxBuffer(4) to RxBuffer(11).
            For i = 0 To 7
                pData(i) = RxBuffer(4 + i)
            Next
            SubPageReadMainEepRom = True
        End If

        Exit Function
ErrHandl:

    End Function

    ''' <summary>
    ''' Writes 8 bytes from writeData to the main EEPROM at writeAdr, with the low address byte
    ''' first as in SubPageReadMainEepRom. writeData needs at least 8 elements, or the copy raises
    ''' an error and False is returned. An ACK is the only check, and nothing is read back.
    ''' </summary>
    Public Function SubPageWriteMainEepRom(ByVal writeAdr As Integer, ByVal writeData() As Byte) As Boolean

        Dim snd(14) As Byte
        Dim i As Integer
        Dim cnvWork(2) As Byte

        SubPageWriteMainEepRom = False

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = 0
        ' Length 0x0C is 12, the bytes after index 2 in this 15-byte frame: index 3, the command,
        ' two address bytes and 8 data bytes.
        snd(2) = &HC
        snd(3) = &H3
        snd(4) = CMD_WRITE_MAIN_EEPROM_PAGE
        cnvWork(0) = CByte(writeAdr \ 256)
        cnvWork(1) = CByte(writeAdr Mod 256)
        snd(5) = cnvWork(1)
        snd(6) = cnvWork(0)
        For i = 0 To 7
            snd(7 + i) = writeData(i)
        Next
        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next

        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1

        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            SubPageWriteMainEepRom = False
            Exit Function
        Else
            SubPageWriteMainEepRom = True
        End If

        Exit Function
ErrHandl:

    End Function

    ''' <summary>
    ''' Sends the same page-read frame as SubPageReadTXEepRom but parses the reply as a list of
    ''' 16-bit addresses in pReadAdr. It returns True unless the type is unknown or the exchange
    ''' fails.
    ''' </summary>
    Public Function SubSendReadEepromPage_Address(ByVal type As Integer, ByVal srcAdr As Integer, ByRef pReadAdr() As Integer) As Boolean

        Dim snd(6) As Byte
        Dim ackCnt As Integer
        Dim i As Integer
        Dim cnvWork(2) As Byte

        SubSendReadEepromPage_Address = True

        snd(0) = &H2
        snd(1) = 0
        snd(2) = &H4
        snd(3) = &H3
        Select Case type
            Case TARGET_DWT_B01, TARGET_DWT_P01, TARGET_DWM_01, TARGET_DWT_B01_E, TARGET_DWT_P01_E
                snd(4) = CMD_TX_READ_EEPROM_PAGE
            Case TARGET_DWR_S01D
                snd(4) = CMD_RX1_READ_EEPROM_PAGE
            Case Else
                SubSendReadEepromPage_Address = False
                Exit Function
        End Select
        cnvWork(0) = CByte(srcAdr \ 256)
        cnvWork(1) = CByte(srcAdr Mod 256)
        snd(5) = cnvWork(0)
        snd(6) = cnvWork(1)

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1

        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            SubSendReadEepromPage_Address = False
            Exit Function
        Else
            ' RxBuffer(4) is used as the last index, so ackCnt + 1 addresses are read, each
            ' little-endian from the byte pairs starting at index 5. Example: RxBuffer(4) = 1 with
            ' bytes 5 to 8 = 0x34, 0x12, 0x78, 0x56 gives 0x1234 and 0x5678. ReDim drops whatever
            ' pReadAdr held before.
            ackCnt = RxBuffer(4)
            ReDim pReadAdr(ackCnt)
            For i = 0 To ackCnt
                pReadAdr(i) = RxBuffer(5 + 2 * i) + 256 * RxBuffer(6 + 2 * i)
            Next
            Exit Function
        End If

        Exit Function

ErrHandl:
        SubSendReadEepromPage_Address = False

    End Function

    ''' <summary>
    ''' Sends the same page-read frame as SubSendReadEepromPage_Address but keeps a single reply
    ''' byte, RxBuffer(5), the second byte after the ACK byte, in pDstSts.
    ''' </summary>
    Public Function SubSendReadEepromPage_Destination(ByVal type As Integer, ByVal srcAdr As Integer, ByRef pDstSts As Byte) As Boolean

        Dim snd(6) As Byte
        Dim cnvWork(2) As Byte

        SubSendReadEepromPage_Destination = True

        snd(0) = &H2
        snd(1) = 0
        snd(2) = &H4
        snd(3) = &H3
        Select Case type
            Case TARGET_DWT_B01, TARGET_DWT_P01, TARGET_DWM_01, TARGET_DWT_B01_E, TARGET_DWT_P01_E
                snd(4) = CMD_TX_READ_EEPROM_PAGE
            Case TARGET_DWR_S01D
                snd(4) = CMD_RX1_READ_EEPROM_PAGE
            Case Else
                SubSendReadEepromPage_Destination = False
                Exit Function
        End Select
        cnvWork(0) = CByte(srcAdr \ 256)
        cnvWork(1) = CByte(srcAdr Mod 256)
        snd(5) = cnvWork(0)
        snd(6) = cnvWork(1)

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1

        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            SubSendReadEepromPage_Destination = False
            Exit Function
        Else
            pDstSts = RxBuffer(5)
            SubSendReadEepromPage_Destination = True
            Exit Function
        End If

        Exit Function

ErrHandl:
        SubSendReadEepromPage_Destination = False

    End Function

    ''' <summary>
    ''' Brings the device channel plan in line with the resource chosen by strDestination. It maps
    ''' the string to a plan category, loads the resource, opens the port and reads every page back
    ''' from the device. It writes the plan only if compareBuffer finds a difference. A match still
    ''' closes the port and returns True.
    ''' </summary>
    Public Function SubWriteChannelPlan(ByVal tgt As Short, ByRef pErrCode As Short, ByVal strDestination As String) As Boolean

        Dim i As Integer

        Dim fileData As stEepromData() = Nothing
        Dim readData As stEepromData() = Nothing

        Dim fileCategory As Integer

        On Error GoTo ErrHandl
        ' pErrCode is set before each stage, so a False return holds the code of the stage that
        ' stopped it. An unknown destination leaves MSG_ERR_CH_DEST.
        pErrCode = MSG_ERR_CH_DEST

        '**********************************************
        '波形データファイル読込み
        '**********************************************
        Select Case strDestination
            Case STR_CE3338
                fileCategory = TYPE_CH_PLAN_CE3338
            Case STR_CE4248
                fileCategory = TYPE_CH_PLAN_CE4248
            Case STR_CE5157
                fileCategory = TYPE_CH_PLAN_CE5157
            Case STR_CE6267
                fileCategory = TYPE_CH_PLAN_CE6267
            Case STR_U1424
                fileCategory = TYPE_CH_PLAN_U1424
            Case STR_U3040
                fileCategory = TYPE_CH_PLAN_U3040
            Case STR_U4250
                fileCategory = TYPE_CH_PLAN_U4250
            Case STR_JB
                fileCategory = TYPE_CH_PLAN_JB
            Case STR_J1234B
                fileCategory = TYPE_CH_PLAN_J1234B
            Case Else
                Exit Function
        End Select

        ' A resource load failure exits before the port is opened.
        pErrCode = MSG_ERR_RESOURCE_READ
        If Read_Resource_Channel_Plan(tgt, fileCategory) = False Then
            Exit Function
        End If

        '**********************************************
        'COMPORT OPEN
        '**********************************************
        pErrCode = MSG_ERR_COMPORT_OPEN
        If PortOpen(ParityNONE, 1) = False Then
            Exit Function
        End If

        ' Both buffers start as Nothing. ReDim Preserve sizes them to UBound(Eeprom) + 1 pages,
        ' and Initialize is called on each element before readChannelPlan fills its data.
        ReDim Preserve fileData(UBound(Eeprom))
        ReDim Preserve readData(UBound(Eeprom))

        For i = 0 To UBound(Eeprom)
            fileData(i).Initialize()
            readData(i).Initialize()
        Next

        '**********************************************
        'CHANNEL PLAN READ FROM FILE AND AGE DEVICE
        '**********************************************
        SetProgressBarValue(0)
        PutProgressBarMsg("Channel plan update :" & vbCrLf & "Reading data ...")
        ' This call, the compare and the write use the global TargetType, not tgt; tgt goes only
        ' to Read_Resource_Channel_Plan. fileData receives the first unit's pages and readData the
        ' second unit's, which are filled only for TARGET_DWR_S01D.
        If (readChannelPlan(TargetType, pErrCode, fileData, readData) = False) Then
            Exit Function
        End If

        '**********************************************
        'FILE and MAIN CPU EEPROM DATA COMPARISON
        '**********************************************
        If compareBuffer(TargetType, Eeprom, fileData, readData) = True Then
            ' The device already matches, so the write is skipped but the port is still closed.
            GoTo endWrite
        End If

        SetProgressBarValue(0)
        PutProgressBarMsg("Channel plan update :" & vbCrLf & "Writing new data ...")
        ' A write failure exits with the pErrCode set by writeChannelPlan, and the failing page
        ' routine has already closed the port.
        If (writeChannelPlan(TargetType, pErrCode) = False) Then
            Exit Function
        End If

endWrite:
        Call PortClose()

        SubWriteChannelPlan = True

        Exit Function
ErrHandl:

    End Function

    ''' <summary>
    ''' Reflashes the FPGA image held in FlashRom. It loads the resource, opens the port, queries
    ''' the flash type, erases sectors 0 to 15, then sends every page from the highest index down to
    ''' 0. Each helper closes the port when fncSendBinary returns RCV_FAIL.
    ''' </summary>
    Public Function SubWriteFPGA(ByRef pErrCode As Short) As Boolean

        Dim sector As Short
        Dim page As Int32

        On Error GoTo ErrHandl
        pErrCode = MSG_ERR_FPGA_READ

        '**********************************************
        '波形データファイル読込み
        '**********************************************
        If Read_Resource_FPGA() = False Then
            Exit Function
        End If

        '**********************************************
        'COMPORT OPEN
        '**********************************************
        pErrCode = MSG_ERR_COMPORT_OPEN
        If PortOpen(ParityNONE, 1) = False Then
            Exit Function
        End If

        '**********************************************
        'FPGA VENDOR READ
        '**********************************************
        pErrCode = MSG_ERR_FPGA_READ_FLASHTYPE
        If subSendReadFlashType() = False Then
            Exit Function
        End If

        '**********************************************
        'FPGA ERASE
        '**********************************************
        SetProgressBarValue(0)
        PutProgressBarMsg("FPGA Update :" & vbCrLf & "Erasing old data ...")
        pErrCode = MSG_ERR_FPGA_ERASE
        ' Progress is sector / 15 × 100: sector 3 gives 20 and sector 15 gives 100.
        For sector = 0 To 15
            If subSendSectorErase(sector) = False Then
                Exit Function
            End If
            SetProgressBarValue((sector / 15) * 100)
        Next

        '**********************************************
        'FPGA WRITE
        '**********************************************
        SetProgressBarValue(0)
        PutProgressBarMsg("FPGA Update :" & vbCrLf & "Writing new data ...")
        pErrCode = MSG_ERR_FPGA_WRITE
        ' Pages are sent from the top index down, and the progress value rises from 0 at the first
        ' page to 100 at page 0. Example: UBound 99 and page 74 give 25.
        For page = UBound(FlashRom) To 0 Step -1
            If subSendPageData(page) = False Then
                Exit Function
            End If
            SetProgressBarValue(((UBound(FlashRom) - page) / UBound(FlashRom)) * 100)
        Next

        Call PortClose()

        SubWriteFPGA = True

        Exit Function
ErrHandl:

    End Function

    ''' <summary>
    ''' Follows the same steps as SubWriteFPGA for the RM CPU. Here one bulk erase frame replaces
    ''' the per-sector erase, and every frame carries 0x02 in byte 3.
    ''' </summary>
    Public Function SubWriteRmCPU(ByVal tgt As Short, ByRef pErrCode As Short) As Boolean

        Dim page As Integer

        On Error GoTo ErrHandl
        pErrCode = MSG_ERR_RM_READ

        '**********************************************
        '波形データファイル読込み
        '**********************************************
        If Read_Resource_CPU(tgt, TYPE_RM_CPU) = False Then
            Exit Function
        End If

        '**********************************************
        'COMPORT OPEN
        '**********************************************
        pErrCode = MSG_ERR_COMPORT_OPEN
        If PortOpen(ParityNONE, 1) = False Then
            Exit Function
        End If

        '**********************************************
        'RM CPU FLASH TYPE READ
        '**********************************************
        pErrCode = MSG_ERR_RM_READ_FLASHTYPE
        If subSendReadFlashTypeForRM() = False Then
            Exit Function
        End If

        '**********************************************
        'RM CPU ERASE
        '**********************************************
        PutProgressBarMsg("RF REMOTE CPU Update :" & vbCrLf & "Erasing old data ...")
        pErrCode = MSG_ERR_RM_ERASE
        If subSendBulkEraseForRM() = False Then
            Exit Function
        End If

        '**********************************************
        'RM CPU WRITE
        '**********************************************
        SetProgressBarValue(0)
        PutProgressBarMsg("RF REMOTE CPU Update :" & vbCrLf & "Writing new data ...")
        pErrCode = MSG_ERR_RM_WRITE
        For page = UBound(FlashRom) To 0 Step -1
            If subSendPageDataForRM(page) = False Then
                Exit Function
            End If
            SetProgressBarValue(((UBound(FlashRom) - page) / UBound(FlashRom)) * 100)
        Next

        Call PortClose()

        SubWriteRmCPU = True

        Exit Function
ErrHandl:

    End Function

    ''' <summary>
    ''' Reflashes the main CPU. It loads the resource, opens the port, switches to the boot loader,
    ''' erases pages 0 to 479 and writes FlashRom top down. It then reads everything back into
    ''' ReadFlashRom top down, compares byte by byte, and switches back with ENTER_APPLY. Each
    ''' failure returns False with pErrCode naming the stage.
    ''' </summary>
    Public Function SubWriteMainCPU(ByVal tgt As Short, ByRef pErrCode As Short) As Boolean

        ' 256 bytes, the amount subReadPageDataForMainCpu_ErasePage fills when an erase answers
        ' NAK.
        Dim readPage(255) As Byte
        Dim sts As E_RCV = E_RCV.NG

        Dim pageLoop As Integer
        Dim dataLoop As Integer
        Dim page As Integer

        On Error GoTo ErrHandl
        pErrCode = MSG_ERR_CPU_READ

        '**********************************************
        '波形データファイル読込み
        '**********************************************
        If Read_Resource_CPU(tgt, TYPE_MAIN_CPU) = False Then
            Exit Function
        End If

        '**********************************************
        'COMPORT OPEN
        '**********************************************
        pErrCode = MSG_ERR_COMPORT_OPEN
        If PortOpen(ParityNONE, 1) = False Then
            Exit Function
        End If

        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Entring to boot loader mode ...")
        pErrCode = MSG_ERR_CPU_BOOT1
        ' ENTER_BOOT_LOADER sends command 0x0C. The port is then closed and reopened by
        ' waitComPort, which waits about 5 seconds first. A failure to reopen reports code 20.
        If subSendEnterBootLoaderForMainCpu(ENTER_BOOT_LOADER) = False Then
            Exit Function
        End If
        ' The port is closed before waitComPort, which opens it again.
        Call PortClose()

        pErrCode = MSG_ERR_COMPORT_OPEN

        If waitComPort() = False Then
            Exit Function
        End If

        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Erasing old data ...")
        'ERASE PAGE 0 to 479
        pErrCode = MSG_ERR_CPU_ERASE
        ' 0x1DF is 479, so 480 page numbers are erased whatever the number of pages in FlashRom.
        For page = 0 To &H1DF
            sts = subErasePageDataForMainCpu(page)
            ' ACK means the page was erased. NAK means the device refused, so the page is read
            ' back and accepted only if all 256 bytes are 0xFF. Any other result, or a non-blank
            ' page that reaches GoTo err, exits with MSG_ERR_CPU_ERASE.
            If sts = E_RCV.ACK Then
                '           セクタ消去成功
            ElseIf sts = E_RCV.NAK Then
                '           セクタ消去失敗（既にブランク）
                If subReadPageDataForMainCpu_ErasePage(page, readPage) = False Then
                    Exit Function
                End If
                '                       読み込んだデータがクリアされていることを確認
                For dataLoop = 0 To 255
                    If readPage(dataLoop) <> &HFF Then
                        GoTo err
                    End If
                Next
            Else
err:
                '           ERR
                Exit Function
            End If

            ' page / 479 × 100 runs from 0 at page 0 to 100 at page 479.
            SetProgressBarValue((page / 479) * 100)
        Next

        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Writing new data ...")
        pErrCode = MSG_ERR_CPU_WRITE
        ' Pages are written top index first, and the read-back below runs in the same order.
        For page = UBound(FlashRom) To 0 Step -1
            If subSendPageDataForMainCpu(page) = False Then
                Exit Function
            End If
            SetProgressBarValue(((UBound(FlashRom) - page) / UBound(FlashRom)) * 100)
        Next

        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Reading data ...")
        pErrCode = MSG_ERR_CPU_READ_FLASH
        ' The read-back uses ReadFlashRom's own PageStartAddress values, while the verify compares
        ' by index. ReadFlashRom must therefore cover at least as many pages as FlashRom, with the
        ' same address at each index.
        For page = UBound(ReadFlashRom) To 0 Step -1
            If subReadPageDataForMainCpu(page) = False Then
                Exit Function
            End If
            SetProgressBarValue(((UBound(ReadFlashRom) - page) / UBound(ReadFlashRom)) * 100)
        Next

        pErrCode = MSG_ERR_CPU_VERIFY
        ' Each byte of each written page must match. The first difference returns False with
        ' MSG_ERR_CPU_VERIFY, and ENTER_APPLY is never sent.
        For pageLoop = 0 To UBound(FlashRom)
            '★★★★★のシリアルコマンドPCの書き込みデータ、読出し時の返信は1ページ256バイト固定
            For dataLoop = 0 To UBound(FlashRom(0).data)
                If ReadFlashRom(pageLoop).data(dataLoop) <> FlashRom(pageLoop).data(dataLoop) Then
                    Exit Function
                End If
            Next
        Next

        SetProgressBarValue(0)
        PutProgressBarMsg("Now starting  ...")
        pErrCode = MSG_ERR_CPU_BOOT2
        ' ENTER_APPLY sends command 0x0B. The port is then closed, reopened after the same wait,
        ' and closed again before True is returned.
        If subSendEnterBootLoaderForMainCpu(ENTER_APPLY) = False Then
            Exit Function
        End If
        Call PortClose()

        pErrCode = MSG_ERR_COMPORT_OPEN

        If waitComPort() = False Then
            Exit Function
        End If

        Call PortClose()

        SubWriteMainCPU = True

        Exit Function
ErrHandl:

    End Function

    ''' <summary>
    ''' Restart only: ENTER_BOOT_LOADER, a port reopen, then ENTER_APPLY. Nothing is erased or
    ''' written.
    ''' </summary>
    Public Function SubResetMainCPU(ByRef pErrCode As Short) As Boolean

        On Error GoTo ErrHandl

        pErrCode = MSG_ERR_COMPORT_OPEN
        If PortOpen(ParityNONE, 1) = False Then
            Exit Function
        End If

        SetProgressBarValue(0)
        PutProgressBarMsg("Now starting  ...")
        pErrCode = MSG_ERR_CPU_BOOT1
        If subSendEnterBootLoaderForMainCpu(ENTER_BOOT_LOADER) = False Then
            Exit Function
        End If
        Call PortClose()

        pErrCode = MSG_ERR_COMPORT_OPEN
        If waitComPort() = False Then
            Exit Function
        End If

        pErrCode = MSG_ERR_CPU_BOOT2
        ' ENTER_APPLY is sent over the port waitComPort opened again. pErrCode is changed first,
        ' so a failure here reports MSG_ERR_CPU_BOOT2.
        If subSendEnterBootLoaderForMainCpu(ENTER_APPLY) = False Then
            Exit Function
        End If

        Call PortClose()

        SubResetMainCPU = True

        Exit Function
ErrHandl:

    End Function

#Region ""

    ''' <summary>
    ''' Sends one frame and waits for the reply. Returns RCV_ACK on ACK and RCV_FAIL otherwise.
    ''' </summary>
    Private Function fncSendBinary(ByRef bin() As Byte) As Short

        Dim errRetry As Short

        fncSendBinary = RCV_FAIL

        On Error GoTo ErrHandl

        ' Up to 10 attempts. A NAK (Sts_NAK) or a timeout (Sts_TimeOut) uses one attempt, and an
        ' ACK returns at once. After 10 failures the value set above, RCV_FAIL, is returned.
        Do While errRetry < MAX_SEND_RETRY
            '送信タイムアウトタイマ用意
            Application.DoEvents()
            '送信バッファ空にする
            FrmMain.SerialPort1.DiscardOutBuffer()
            ' Dropping unread input keeps a late reply to an earlier attempt out of this one's
            ' count.
            FrmMain.SerialPort1.DiscardInBuffer()
            '送信バッファへデータセット
            FrmMain.SerialPort1.Write(bin, 0, UBound(bin) + 1)
            '読み込みバイト数に 1000 セット
            ReadRequestByteCount = 1000
            '返信待ちをセット
            ComStatus = Sts_Wait
            '応答待ちタイマ用意
            FrmMain.TimTimeout.Start()
            '応答待ちループ
            Do
                ' The loop only reads RxBuffer, RxReceivedIndex and ComStatus, and DoEvents lets
                ' other handlers change them. Nothing in this loop sets Sts_TimeOut, so a timeout
                ' is seen only when ComStatus is changed elsewhere after TimTimeout starts.
                Application.DoEvents()
                If RxReceivedIndex >= 3 Then
                    '受信バッファに3バイト以上あれば可変長の処理開始
                    ReadRequestByteCount = RxBuffer(1) * (&H100) + RxBuffer(2) '応答メッセージは常に2バイト目にサイズを記したテキスト
                    ' The length counts the bytes after the 3-byte header. Example: bytes 1 and 2
                    ' = 0x00, 0x21 give 33, so the reply is complete once 36 bytes are in. Until
                    ' three bytes arrive, ReadRequestByteCount keeps the value set before sending.
                    If RxReceivedIndex >= (ReadRequestByteCount + 3) Then
                        '受け取るべき全てのバイト数を受け取ったとみなす

                        Select Case RxBuffer(3)
                            Case &H41 ' 3バイト目はA(acknowledge)かN(not acknowledge)が返ってくる
                                ComStatus = Sts_ACK
                                RxReceivedIndex = 0 '受信スタンバイポインタリセット
                            ' A complete reply whose status byte is neither value leaves ComStatus
                            ' at Sts_Wait. The wait then goes on until the status is changed
                            ' elsewhere.
                            Case &H4E
                                ComStatus = Sts_NAK
                                RxReceivedIndex = 0 '受信スタンバイポインタリセット
                        End Select
                    End If
                End If
            Loop Until ComStatus <> Sts_Wait
            ' ACK ends the retry loop at once with RCV_ACK and leaves the reply in RxBuffer for
            ' the caller to copy. NAK and timeout each count one attempt and resend the same
            ' frame.
            Select Case ComStatus
                Case Sts_ACK
                    fncSendBinary = RCV_ACK
                    FrmMain.TimTimeout.Stop()
                    RxReceivedIndex = 0 '受信スタンバイポインタリセット
                    ReadRequestByteCount = -1
                    Exit Do
                Case Sts_NAK
                    errRetry = errRetry + 1
                    FrmMain.TimTimeout.Stop()
                    RxReceivedIndex = 0 '受信スタンバイポインタリセット
                    ReadRequestByteCount = -1
                Case Sts_TimeOut
                    errRetry = errRetry + 1
                    RxReceivedIndex = 0 '受信スタンバイポインタリセット
            End Select
        Loop

        Exit Function

ErrHandl:

        fncSendBinary = RCV_FAIL 'UPDATE ERROR
    End Function

    ''' <summary>
    ''' Makes one attempt of the fncSendBinary exchange and reports how it ended instead of
    ''' retrying. subErasePageDataForMainCpu can then treat a NAK as a page to check rather than a
    ''' failure.
    ''' </summary>
    Private Function fncSendBinary_erasePage(ByRef bin() As Byte) As E_RCV

        Dim sts As E_RCV

        On Error GoTo ErrHandl

        sts = E_RCV.NG

        Application.DoEvents()
        '送信バッファ空にする
        FrmMain.SerialPort1.DiscardOutBuffer()
        FrmMain.SerialPort1.DiscardInBuffer()
        '送信バッファへデータセット
        FrmMain.SerialPort1.Write(bin, 0, UBound(bin) + 1)
        '読み込みバイト数に 1000 セット
        ReadRequestByteCount = 1000
        '返信待ちをセット
        ComStatus = Sts_Wait
        '応答待ちタイマ用意
        FrmMain.TimTimeout.Start()
        '応答待ちループ
        Do
            Application.DoEvents()
            If RxReceivedIndex >= 3 Then
                '受信バッファに3バイト以上あれば可変長の処理開始
                ReadRequestByteCount = RxBuffer(1) * (&H100) + RxBuffer(2) '応答メッセージは常に2バイト目にサイズを記したテキスト
                If RxReceivedIndex >= (ReadRequestByteCount + 3) Then
                    '受け取るべき全てのバイト数を受け取ったとみなす
                    Select Case RxBuffer(3)
                        Case &H41 ' 3バイト目はA(acknowledge)かN(not acknowledge)が返ってくる
                            ComStatus = Sts_ACK
                            RxReceivedIndex = 0 '受信スタンバイポインタリセット
                        Case &H4E
                            ComStatus = Sts_NAK
                            RxReceivedIndex = 0 '受信スタンバイポインタリセット
                    End Select
                End If
            End If
        Loop Until ComStatus <> Sts_Wait
        ' Uses the same mapping as fncSendBinary, plus NG for any other status. Only the ACK and
        ' NAK cases stop TimTimeout here.
        Select Case ComStatus
            Case Sts_ACK
                sts = E_RCV.ACK
                FrmMain.TimTimeout.Stop()
                RxReceivedIndex = 0 '受信スタンバイポインタリセット
                ReadRequestByteCount = -1
            Case Sts_NAK
                sts = E_RCV.NAK
                FrmMain.TimTimeout.Stop()
                RxReceivedIndex = 0 '受信スタンバイポインタリセット
                ReadRequestByteCount = -1
            Case Sts_TimeOut
                sts = E_RCV.TIMEOUT
                RxReceivedIndex = 0 '受信スタンバイポインタリセット
            Case Else
                sts = E_RCV.NG
                RxReceivedIndex = 0 '受信スタンバイポインタリセット
        End Select

        fncSendBinary_erasePage = sts

        Exit Function

ErrHandl:

        fncSendBinary_erasePage = E_RCV.NG

    End Function
    ''' <summary>
    ''' Erases one FPGA flash sector, with the sector number in byte 5 and bytes 6 and 7 left at 0.
    ''' SectorNumber is narrowed to a byte, so a value outside 0 to 255 raises an error and returns
    ''' False. SubWriteFPGA passes only 0 to 15.
    ''' </summary>
    Private Function subSendSectorErase(ByRef SectorNumber As Short) As Boolean

        Dim snd(7) As Byte

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = 0
        snd(2) = &H5
        snd(3) = &H1
        snd(4) = &H1
        snd(5) = SectorNumber
        snd(6) = &H0
        snd(7) = &H0

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subSendSectorErase = False
            Exit Function
        End If

        subSendSectorErase = True

        Exit Function

ErrHandl:

        subSendSectorErase = False

    End Function

    ''' <summary>
    ''' Sends one FlashRom page: command 0x03, a 3-byte address, then the page data from index 8.
    ''' Bytes 1 and 2 hold 0x0105, which is 261, the bytes after index 2 in this 264-byte frame.
    ''' </summary>
    Private Function subSendPageData(ByRef SendIndex As Integer) As Boolean

        Dim i As Int16
        Dim snd(7 + 256) As Byte
        Dim stTextArr As String

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = &H1
        snd(2) = &H5
        snd(3) = &H1
        snd(4) = &H3

        ' PageStartAddress becomes six hex digits, padded with zeros on the left, and is split
        ' into three bytes, high first. Example: 0x1A00 gives "001A00", sent as 0x00, 0x1A, 0x00.
        ' An address longer than six hex digits gives Left a negative length, which raises an
        ' error and returns False.
        stTextArr = Left("000000", Len("000000") - Len(Hex(FlashRom(SendIndex).PageStartAddress))) + Hex(FlashRom(SendIndex).PageStartAddress)
        snd(5) = Val("&H" + Mid(stTextArr, 1, 2) + "&")
        snd(6) = Val("&H" + Mid(stTextArr, 3, 2) + "&")
        snd(7) = Val("&H" + Mid(stTextArr, 5, 2) + "&")
        ' Copies up to UBound(data). Data longer than 256 bytes runs past snd and returns False,
        ' and shorter data leaves the rest of snd at 0.
        For i = 0 To UBound(FlashRom(SendIndex).data)
            snd(i + 8) = FlashRom(SendIndex).data(i)
        Next

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subSendPageData = False
            Exit Function
        End If

        subSendPageData = True

        Exit Function

ErrHandl:

        subSendPageData = False
    End Function

    ''' <summary>
    ''' Queries the FPGA flash type with command 0x00. Only the ACK is checked, and the reply data
    ''' is not read.
    ''' </summary>
    Private Function subSendReadFlashType() As Boolean

        Dim snd(4) As Byte

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = &H0
        snd(2) = &H2
        snd(3) = &H1
        snd(4) = &H0

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subSendReadFlashType = False
            Exit Function
        End If

        subSendReadFlashType = True

        Exit Function

ErrHandl:

        subSendReadFlashType = False
    End Function

    ''' <summary>
    ''' Sends the same query as subSendReadFlashType, with byte 3 set to 0x02 as in the other RM
    ''' frames.
    ''' </summary>
    Private Function subSendReadFlashTypeForRM() As Boolean

        Dim snd(4) As Byte

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = &H0
        snd(2) = &H2
        snd(3) = &H2
        snd(4) = &H0

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subSendReadFlashTypeForRM = False
            Exit Function
        End If

        subSendReadFlashTypeForRM = True

        Exit Function

ErrHandl:

        subSendReadFlashTypeForRM = False
    End Function

    ''' <summary>
    ''' RM version of subSendPageData. Byte 3 is 0x02 and exactly 256 data bytes are copied, so data
    ''' must hold at least 256.
    ''' </summary>
    Private Function subSendPageDataForRM(ByRef SendIndex As Integer) As Boolean

        Dim i As Int16
        Dim snd(7 + 256) As Byte
        Dim stTextArr As String

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = &H1
        snd(2) = &H5
        snd(3) = &H2
        snd(4) = &H3

        stTextArr = Left("000000", Len("000000") - Len(Hex(FlashRom(SendIndex).PageStartAddress))) + Hex(FlashRom(SendIndex).PageStartAddress)
        snd(5) = Val("&H" + Mid(stTextArr, 1, 2) + "&")
        snd(6) = Val("&H" + Mid(stTextArr, 3, 2) + "&")
        snd(7) = Val("&H" + Mid(stTextArr, 5, 2) + "&")

        For i = 0 To 255
            snd(i + 8) = FlashRom(SendIndex).data(i)
        Next

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subSendPageDataForRM = False
            Exit Function
        End If

        subSendPageDataForRM = True

        Exit Function

ErrHandl:

        subSendPageDataForRM = False
    End Function


    ''' <summary>
    ''' Erases the RM CPU in one frame, command 0x02 with byte 3 = 0x02. Only the ACK is checked.
    ''' </summary>
    Private Function subSendBulkEraseForRM() As Boolean

        Dim snd(4) As Byte

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = &H0
        snd(2) = &H2
        snd(3) = &H2
        snd(4) = &H2

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subSendBulkEraseForRM = False
            Exit Function
        End If

        subSendBulkEraseForRM = True

        Exit Function

ErrHandl:

        subSendBulkEraseForRM = False

    End Function

#End Region

#Region "PRIVATE "

#Region "WRITE Eeprom"
    ''' <summary>
    ''' Pages go from the top index down to 0. For TARGET_DWR_S01D, each page is written to
    ''' CHANNEL_PLAN_RX1 and then to CHANNEL_PLAN_RX2 before the next page. pErrCode stays 23 if any
    ''' write fails.
    ''' </summary>
    Private Function writeChannelPlan(ByVal tgt As Short, ByRef pErrCode As Short) As Boolean

        Dim page As Integer

        On Error GoTo ErrHandl

        Select Case tgt
            Case TARGET_DWT_B01, TARGET_DWT_P01, TARGET_DWM_01, TARGET_DWT_B01_E, TARGET_DWT_P01_E
                ' Target is a module-level value that subSendWritePageDataForChannelPlan reads to
                ' pick the command byte, so it must be set before each page call.
                Target = CHANNEL_PLAN
                For page = UBound(Eeprom) To 0 Step -1
                    pErrCode = MSG_ERR_CH_WRITE
                    If subSendWritePageDataForChannelPlan(page) = False Then
                        Exit Function
                    End If
                    SetProgressBarValue(((UBound(Eeprom) - page) / UBound(Eeprom)) * 100)
                Next
            Case TARGET_DWR_S01D
                For page = UBound(Eeprom) To 0 Step -1
                    '親機の書き込み
                    Target = CHANNEL_PLAN_RX1
                    pErrCode = MSG_ERR_CH_WRITE
                    If subSendWritePageDataForChannelPlan(page) = False Then
                        Exit Function
                    End If
                    '子機の書き込み(1番)
                    Target = CHANNEL_PLAN_RX2
                    pErrCode = MSG_ERR_CH_WRITE
                    If subSendWritePageDataForChannelPlan(page) = False Then
                        Exit Function
                    End If
                    ' Progress advances once per page, after both units have taken it.
                    SetProgressBarValue(((UBound(Eeprom) - page) / UBound(Eeprom)) * 100)
                Next

            Case Else
                Exit Function
        End Select

        writeChannelPlan = True

        Exit Function
ErrHandl:

    End Function
    ''' <summary>
    ''' Writes one 32-byte Eeprom page to the unit chosen by Target. There is no On Error here, so a
    ''' raised error goes to writeChannelPlan's handler, which returns False.
    ''' </summary>
    Private Function subSendWritePageDataForChannelPlan(ByRef SendIndex As Integer) As Boolean

        Dim i As Int16
        Dim snd(34 + 5) As Byte
        Dim stTextArr As String

        snd(0) = &H2
        snd(1) = &H0
        snd(2) = &H24
        snd(3) = &H3

        Select Case Target
            Case CHANNEL_PLAN
                snd(4) = &HA
            Case CHANNEL_PLAN_RX1
                snd(4) = &H1E
            Case CHANNEL_PLAN_RX2
                snd(4) = &H20
        End Select

        ' PageStartAddress becomes four padded hex digits, sent high byte first. Example: 0x0180
        ' gives "0180", sent as 0x01, 0x80. Unlike the read, this uses the stored page address
        ' rather than one computed from the index.
        stTextArr = Left("0000", Len("0000") - Len(Hex(Eeprom(SendIndex).PageStartAddress))) + Hex(Eeprom(SendIndex).PageStartAddress)
        snd(5) = Val("&H" + Mid(stTextArr, 1, 2) + "&")
        snd(6) = Val("&H" + Mid(stTextArr, 3, 2) + "&")
        ' The 32 bytes fill indexes 7 to 38, and snd(39) stays 0 in the 40 bytes sent.
        For i = 0 To 31
            snd(i + 7) = Eeprom(SendIndex).data(i)
        Next

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subSendWritePageDataForChannelPlan = False
            Exit Function
        Else
            subSendWritePageDataForChannelPlan = True
        End If

        Exit Function
    End Function
#End Region

    ''' <summary>
    ''' For TARGET_DWR_S01D, each page is read from two units: CHANNEL_PLAN_RX1 into pReadEep1 and
    ''' CHANNEL_PLAN_RX2 into pReadEep2. The other targets read CHANNEL_PLAN into pReadEep1 only, and
    ''' any other type returns False. The page routine has no handler of its own, so errors raised
    ''' there land in this function's handler and give False.
    ''' </summary>
    Private Function readChannelPlan(ByVal tgt As Short, ByRef pErrCode As Short, ByRef pReadEep1() As stEepromData, ByRef pReadEep2() As stEepromData) As Boolean

        Dim page As Integer

        On Error GoTo ErrHandl

        Select Case tgt
            Case TARGET_DWT_B01, TARGET_DWT_P01, TARGET_DWM_01, TARGET_DWT_B01_E, TARGET_DWT_P01_E
                Target = CHANNEL_PLAN
                ' Pages are read from 0 upward, the reverse of the write order.
                For page = 0 To UBound(Eeprom)
                    pErrCode = MSG_ERR_CH_READ
                    If subSendReadPageDataForChannelPlan(page, pReadEep1) = False Then
                        Exit Function
                    End If
                    SetProgressBarValue((page / UBound(Eeprom)) * 100)
                Next
            Case TARGET_DWR_S01D
                For page = 0 To UBound(Eeprom)
                    Target = CHANNEL_PLAN_RX1
                    pErrCode = MSG_ERR_CH_READ
                    If subSendReadPageDataForChannelPlan(page, pReadEep1) = False Then
                        Exit Function
                    End If
                    Target = CHANNEL_PLAN_RX2
                    pErrCode = MSG_ERR_CH_READ
                    '子機読み込み(1番)
                    If subSendReadPageDataForChannelPlan(page, pReadEep2) = False Then
                        Exit Function
                    End If
                    SetProgressBarValue((page / UBound(Eeprom)) * 100)
                Next
            Case Else
                Exit Function
        End Select

        readChannelPlan = True

        Exit Function
ErrHandl:

    End Function
    ''' <summary>
    ''' Reads page index from the unit chosen by Target into pReadEep(index).data(0 to 31). The
    ''' address is computed, not taken from PageStartAddress: EEP_CH_PLAN_ADR + index ×
    ''' MAX_TX_EEPROM_PAGE, sent high byte first. Page 2, for example, gives EEP_CH_PLAN_ADR + 2 ×
    ''' MAX_TX_EEPROM_PAGE.
    ''' </summary>
    Private Function subSendReadPageDataForChannelPlan(ByVal index As Integer, ByRef pReadEep() As stEepromData) As Boolean

        Dim i As Integer
        Dim snd(6) As Byte
        Dim accessAddr As Integer

        '書き込みコマンドの時と違って、ページ番号の128を下のパラメータで補う
        accessAddr = EEP_CH_PLAN_ADR + index * MAX_TX_EEPROM_PAGE

        snd(0) = &H2
        snd(1) = &H0
        snd(2) = &H4
        snd(3) = &H3

        ' Read commands are 0x09, 0x1D and 0x1F for CHANNEL_PLAN, CHANNEL_PLAN_RX1 and
        ' CHANNEL_PLAN_RX2; the matching write commands are one higher. Any other Target leaves
        ' byte 4 at 0.
        Select Case Target
            Case CHANNEL_PLAN
                snd(4) = CMD_TX_READ_EEPROM_PAGE
            Case CHANNEL_PLAN_RX1
                snd(4) = CMD_RX1_READ_EEPROM_PAGE
            Case CHANNEL_PLAN_RX2
                snd(4) = &H1F
        End Select

        snd(5) = CByte(accessAddr \ (&H100))
        snd(6) = CByte(accessAddr Mod (&H100))

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subSendReadPageDataForChannelPlan = False
            Exit Function
        Else
            ' pReadEep must already have index + 1 elements whose data holds 32 bytes, which
            ' SubWriteChannelPlan prepares with ReDim and Initialize.
            For i = 0 To 31
                pReadEep(index).data(i) = RxBuffer(4 + i)
            Next
            subSendReadPageDataForChannelPlan = True
        End If

        Exit Function
    End Function

    ''' <summary>
    ''' Returns True only if every byte of pages 0 to UBound(Eeprom) matches. TARGET_DWR_S01D also
    ''' needs the second unit's read to match. A difference, an unknown type or any error gives
    ''' False, which makes the caller write the plan.
    ''' </summary>
    Private Function compareBuffer(ByVal targetType As Short, ByVal readResource() As stEepromData, ByVal readEep1() As stEepromData, ByVal readEep2() As stEepromData) As Boolean
        Dim page As Integer
        Dim dataLoop As Integer
        Dim dataLoop2 As Integer

        ' Starts True, so leaving the Select without a jump to err means each compared byte
        ' matched. Each page compares bytes 0 to 0x1F, that is 32.
        compareBuffer = True

        On Error GoTo err
        '              EEPROM RESOURCE と 既存のEEPROMをCOMPARE

        Select Case targetType
            Case TARGET_DWT_B01, TARGET_DWT_B01_E
                ' The page range comes from the global Eeprom, not readResource. The caller passes
                ' Eeprom as readResource, so the two agree.
                For page = 0 To UBound(Eeprom)
                    For dataLoop = 0 To &H1F
                        If readResource(page).data(dataLoop) <> readEep1(page).data(dataLoop) Then
                            GoTo err
                        End If
                    Next
                Next
            Case TARGET_DWR_S01D
                For page = 0 To UBound(Eeprom)
                    For dataLoop = 0 To &H1F
                        If readResource(page).data(dataLoop) <> readEep1(page).data(dataLoop) Then
                            GoTo err
                        End If
                    Next
                    ' The second unit is checked against the same resource page as the first.
                    For dataLoop2 = 0 To &H1F
                        If readResource(page).data(dataLoop2) <> readEep2(page).data(dataLoop2) Then
                            GoTo err
                        End If
                    Next
                Next
            Case TARGET_DWT_P01, TARGET_DWT_P01_E
                For page = 0 To UBound(Eeprom)
                    For dataLoop = 0 To &H1F
                        If readResource(page).data(dataLoop) <> readEep1(page).data(dataLoop) Then
                            GoTo err
                        End If
                    Next
                Next
            Case TARGET_DWM_01
                For page = 0 To UBound(Eeprom)
                    For dataLoop = 0 To &H1F
                        If readResource(page).data(dataLoop) <> readEep1(page).data(dataLoop) Then
                            GoTo err
                        End If
                    Next
                Next
            Case Else
                compareBuffer = False
                Exit Function
        End Select

        Exit Function

err:

        compareBuffer = False

    End Function

#Region "WRITE MAIN_CPU"

    ''' <summary>
    ''' Main CPU page write: byte 3 = 0x05 and command 0x03, followed by the same six-digit address
    ''' split and 256 data bytes as subSendPageData.
    ''' </summary>
    Private Function subSendPageDataForMainCpu(ByRef SendIndex As Integer) As Boolean

        Dim i As Int16
        Dim snd(7 + 256) As Byte
        Dim stTextArr As String

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = &H1
        snd(2) = &H5
        snd(3) = &H5
        snd(4) = &H3

        stTextArr = Left("000000", Len("000000") - Len(Hex(FlashRom(SendIndex).PageStartAddress))) + Hex(FlashRom(SendIndex).PageStartAddress)
        snd(5) = Val("&H" + Mid(stTextArr, 1, 2) + "&")
        snd(6) = Val("&H" + Mid(stTextArr, 3, 2) + "&")
        snd(7) = Val("&H" + Mid(stTextArr, 5, 2) + "&")

        For i = 0 To 255
            snd(i + 8) = FlashRom(SendIndex).data(i)
        Next

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subSendPageDataForMainCpu = False
            Exit Function
        End If

        subSendPageDataForMainCpu = True

        Exit Function

ErrHandl:

        subSendPageDataForMainCpu = False
    End Function

    ''' <summary>
    ''' Reads one page at ReadFlashRom(SendIndex).PageStartAddress with command 0x04. It stores the
    ''' 256 reply bytes from RxBuffer(4) onward in that element's data.
    ''' </summary>
    Private Function subReadPageDataForMainCpu(ByRef SendIndex As Integer) As Boolean
        Dim snd(7) As Byte
        Dim stTextArr As String
        Dim i As Integer

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = &H0
        snd(2) = &H5
        snd(3) = &H5
        snd(4) = &H4

        stTextArr = Left("000000", Len("000000") - Len(Hex(ReadFlashRom(SendIndex).PageStartAddress))) + Hex(ReadFlashRom(SendIndex).PageStartAddress)
        snd(5) = Val("&H" + Mid(stTextArr, 1, 2) + "&")
        snd(6) = Val("&H" + Mid(stTextArr, 3, 2) + "&")
        snd(7) = Val("&H" + Mid(stTextArr, 5, 2) + "&")

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1

        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subReadPageDataForMainCpu = False
            Exit Function
        Else
            For i = 0 To 255
                ReadFlashRom(SendIndex).data(i) = RxBuffer(i + 4)
            Next
            subReadPageDataForMainCpu = True
        End If

        Exit Function
ErrHandl:
        subReadPageDataForMainCpu = False
    End Function

    ''' <summary>
    ''' Erases one 256-byte page of the main CPU flash, given by its number. The address
    ''' sent is page × 256 as three bytes, high byte first. Example: page 0x1DF gives
    ''' 0x01DF00, sent as 0x01, 0xDF, 0x00.
    ''' </summary>
    Private Function subErasePageDataForMainCpu(ByVal page As Integer) As E_RCV

        Dim i As Integer
        Dim snd(7) As Byte
        Dim stTextArr As String
        Dim sts As E_RCV
        Dim retry As Integer

        On Error GoTo ErrHandl

        sts = E_RCV.NG

        snd(0) = &H2
        snd(1) = &H0
        snd(2) = &H5
        snd(3) = &H5 '0x05:FLASHROM 書き込み先メイン CPU
        snd(4) = &H1

        stTextArr = Left("000000", Len("000000") - Len(Hex(page * 256))) + Hex(page * 256)
        snd(5) = Val("&H" + Mid(stTextArr, 1, 2) + "&")
        snd(6) = Val("&H" + Mid(stTextArr, 3, 2) + "&")
        snd(7) = Val("&H" + Mid(stTextArr, 5, 2) + "&")

        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next

        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1

        ' ACK and NAK are final answers and stop the loop at once. NG and TIMEOUT resend the
        ' frame, up to MAX_SEND_RETRY attempts.
        Do While retry < MAX_SEND_RETRY
            '戻り値によって後処理が異なる
            sts = fncSendBinary_erasePage(snd)
            Select Case sts
                Case E_RCV.ACK
                    'OK
                    Exit Do
                Case E_RCV.NAK
                    'NG
                    Exit Do
                Case E_RCV.NG
                    retry = retry + 1
                Case E_RCV.TIMEOUT
                    retry = retry + 1
            End Select
        Loop

        ' The port is closed only when no answer came. After a NAK it stays open, so the caller
        ' can read the page back.
        If (sts = E_RCV.NG) Or (sts = E_RCV.TIMEOUT) Then
            Call PortClose()

            subErasePageDataForMainCpu = sts
            Exit Function
        Else
            subErasePageDataForMainCpu = sts
        End If

        Exit Function

ErrHandl:

        subErasePageDataForMainCpu = E_RCV.NG
    End Function

    ''' <summary>
    ''' Reads back one page by page number, using the address page × 256 as the erase does.
    ''' pErasePage must hold 256 bytes.
    ''' </summary>
    Private Function subReadPageDataForMainCpu_ErasePage(ByVal page As Integer, ByRef pErasePage() As Byte) As Boolean
        Dim snd(7) As Byte
        Dim i As Integer
        Dim stTextArr As String

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = &H0
        snd(2) = &H5
        snd(3) = &H5 '0x05:FLASHROM 書き込み先メイン CPU
        snd(4) = &H4

        stTextArr = Left("000000", Len("000000") - Len(Hex(page * 256))) + Hex(page * 256)
        snd(5) = Val("&H" + Mid(stTextArr, 1, 2) + "&")
        snd(6) = Val("&H" + Mid(stTextArr, 3, 2) + "&")
        snd(7) = Val("&H" + Mid(stTextArr, 5, 2) + "&")

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subReadPageDataForMainCpu_ErasePage = False
            Exit Function
        Else
            For i = 0 To 255
                pErasePage(i) = RxBuffer(i + 4)
            Next
            subReadPageDataForMainCpu_ErasePage = True
        End If

        Exit Function
ErrHandl:
        subReadPageDataForMainCpu_ErasePage = False
    End Function

    ''' <summary>
    ''' ENTER_BOOT_LOADER sends 0x0C and ENTER_APPLY 0x0B. Any other mode leaves byte 4 at 0,
    ''' and the frame is still sent.
    ''' </summary>
    Private Function subSendEnterBootLoaderForMainCpu(ByRef Mode As Short) As Boolean

        Dim snd(4) As Byte

        On Error GoTo ErrHandl

        snd(0) = &H2
        snd(1) = &H0
        snd(2) = &H2
        snd(3) = &H5

        Select Case Mode
            Case ENTER_BOOT_LOADER
                snd(4) = &HC
            Case ENTER_APPLY
                snd(4) = &HB
        End Select

        clearRxBuffer()
        '受信バッファポインタリセット
        RxReceivedIndex = 0
        '受信スタンバイバイトカウントリセット
        ReadRequestByteCount = -1
        If fncSendBinary(snd) = RCV_FAIL Then
            Call PortClose()
            subSendEnterBootLoaderForMainCpu = False
            Exit Function
        End If

        subSendEnterBootLoaderForMainCpu = True

        Exit Function

ErrHandl:

        subSendEnterBootLoaderForMainCpu = False
    End Function
#End Region

    ''' <summary>
    ''' Hides the progress bar and resets its value to 0.
    ''' </summary>
    Private Sub subWriteErrorJob()

        ControlVisibleProgressBar(False)
        SetProgressBarValue(0)

    End Sub

    ''' <summary>
    ''' Zeroes each element of RxBuffer, the step each exchange takes before sending, so a shorter
    ''' reply cannot leave earlier bytes in place.
    ''' </summary>
    Private Sub clearRxBuffer()
        Dim i As Integer

        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next

    End Sub


    ''' <summary>
    ''' Waits, then reopens the port. The first loop runs ten 500 ms rounds of TimComportWait,
    ''' moving the progress bar 10 points per round. The second loop makes up to ten PortOpen
    ''' attempts, each after another 500 ms round. Success leaves the port open for the caller, and
    ''' the tenth failure returns False.
    ''' </summary>
    Private Function waitComPort() As Boolean

        Dim cnt As Short

        On Error GoTo ErrHandl

        Do While (cnt < 10)
            FrmMain.TimComportWait.Interval = 500
            FrmMain.TimComportWait.Start()
            ' Each round waits until TimComportWait.Enabled turns False, running DoEvents in the
            ' meantime.
            Do While FrmMain.TimComportWait.Enabled
                Application.DoEvents()
            Loop
            cnt = cnt + 1
            SetProgressBarValue((cnt / 10) * 100)
        Loop

        For cnt = 0 To 9

            FrmMain.TimComportWait.Interval = 500
            FrmMain.TimComportWait.Start()
            Do While FrmMain.TimComportWait.Enabled
                Application.DoEvents()
            Loop

            If PortOpen(ParityNONE, 1) = True Then
                Exit For
            Else
                ' cnt 9 is the last attempt. An earlier failure just waits another round and tries
                ' again.
                If cnt = 9 Then
                    GoTo ErrHandl
                End If
            End If

        Next

        waitComPort = True

        Exit Function

ErrHandl:
        waitComPort = False

    End Function
#End Region

End Module
