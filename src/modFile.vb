' Loads Intel HEX text embedded as application resources and spreads its bytes into the page
' arrays declared in modDefine. IsReadComplete hands back one line at a time; each reader decodes
' the byte count, address and record type fields and either copies data bytes or updates the upper
' address. Read_Resource_Channel_Plan builds 32-value Eeprom pages, Read_Resource_CPU places bytes
' into 256-value FlashRom pages indexed by address, and Read_Resource_FPGA fills 256-value pages
' in record order. The module-level address and buffer fields are shared by all three readers and
' reset at the start of each, so one read must finish before another starts.
Option Compare Text

Module modFile

    ''' <summary>
    ''' Upper part of the address: a type 04 record stores it to be multiplied by &amp;H10000 later,
    ''' a type 02 record stores it already multiplied by &amp;H10.
    ''' </summary>
    Dim OffsetAddress As Integer
    ''' <summary>
    ''' Address of the next byte; in Read_Resource_CPU it already includes OffsetAddress, in the
    ''' other readers it is the 16-bit record address.
    ''' </summary>
    Dim CurrentAddress As Integer
    Dim StartAddress As Integer

    ''' <summary>
    ''' Position of the next byte inside the page buffer being filled.
    ''' </summary>
    Dim PageDataIndex As Integer
    ''' <summary>
    ''' Page buffers of 256 values for flash and 32 for EEPROM, refilled with &amp;HFF after each
    ''' flush so positions no record touches keep that value.
    ''' </summary>
    Dim PageData(255) As Short
    Dim PageDataEeprom(31) As Short

    ''' <summary>
    ''' Builds the Eeprom page list for one channel plan. Only TARGET_DWM_01 with a TYPE_CH_PLAN_
    ''' code selects a resource; any other pair, a data record starting outside the allowed EEPROM
    ''' range, or a runtime error returns False.
    ''' </summary>
    Public Function Read_Resource_Channel_Plan(ByVal tgt As Short, ByVal type As Integer) As Boolean
        On Error GoTo Err_Exception

        ' ReDim discards pages from any earlier call; Initialize is needed because the new
        ' element's data array is Nothing.
        ReDim Eeprom(0)
        Eeprom(UBound(Eeprom)).Initialize()

        ' initialise arrays.
        For hh As Short = 0 To UBound(PageDataEeprom)
            PageDataEeprom(hh) = &HFF
            Eeprom(UBound(Eeprom)).data(hh) = PageDataEeprom(hh)
        Next hh
        '=========================================
        '       initializes variables
        '=========================================
        OffsetAddress = 0
        PageDataIndex = 0
        CurrentAddress = 0
        StartAddress = 0
        Dim strRecord As String = ""
        ' Mid and InStr count from 1, so the first line starts at index 1.
        Dim lngIndex As Long = 1
        Dim lngBackGetSize As Long = 0
        Dim strResource As String

        Select Case tgt
            Case TARGET_DWM_01
                Select Case type
                    Case TYPE_CH_PLAN_CE3338
                        strResource = My.Resources.Resource1.Channel_Plan_CE33_38__V2_100825A
                    Case TYPE_CH_PLAN_CE4248
                        strResource = My.Resources.Resource1.Channel_Plan_CE42_48__V2_100517A
                    Case TYPE_CH_PLAN_CE5157
                        strResource = My.Resources.Resource1.Channel_Plan_CE51_57__V2_100825A
                    Case TYPE_CH_PLAN_CE6267
                        strResource = My.Resources.Resource1.Channel_Plan_CE62_67__V2_091120A
                    Case TYPE_CH_PLAN_U1424
                        strResource = My.Resources.Resource1.Channel_Plan_U14_25__V2_111103A
                    Case TYPE_CH_PLAN_U3040
                        strResource = My.Resources.Resource1.Channel_Plan_U30_41__V2_111103A
                    Case TYPE_CH_PLAN_U4250
                        strResource = My.Resources.Resource1.Channel_Plan_U42_51__V2_110928A
                    Case TYPE_CH_PLAN_JB
                        strResource = My.Resources.Resource1.Channel_Plan_JB__V2_091120A
                    Case TYPE_CH_PLAN_J1234B
                        strResource = My.Resources.Resource1.Channel_Plan_J_1234B__V2_091211A
                    Case Else
                        GoTo Err_Exception
                End Select
            Case Else
                GoTo Err_Exception
        End Select

        Dim nRow As Short
        Dim recordType As Short

        ' IsReadComplete returns False while another LF-terminated line exists, leaving that line
        ' in strRecord and lngIndex at the start of the following line.
        Do Until IsReadComplete(strResource, strRecord, lngIndex, lngBackGetSize)
            'Checking types
            recordType = Val("&H" & Mid(strRecord, 8, 2) & "&")

            Select Case recordType
                ' Type 04 gives the upper 16 bits of the address; page position and address
                ' restart at 0 for the new region.
                Case &H4
                    OffsetAddress = Val("&H" & Mid(strRecord, 10, 4) & "&")
                    PageDataIndex = 0
                    CurrentAddress = 0
                Case &H0
                    'reading nRow
                    nRow = Val("&H" & Mid(strRecord, 2, 2) & "&")
                    'reading nAddress
                    CurrentAddress = Val("&H" & Mid(strRecord, 4, 4) & "&")
                    ' The three targets named here are checked against the 4095 limit, all others
                    ' against 8191. Only the record's first address is tested, and a failure
                    ' returns False with Eeprom partly built.
                    If tgt = TARGET_DWT_B01 _
                    Or tgt = TARGET_DWT_P01 _
                    Or tgt = TARGET_DWR_S01D Then
                        If CurrentAddress < EEP_CH_PLAN_ADR _
                        Or CurrentAddress > MAX_V1_TX_EEPROM_SIZE Then
                            Return False
                        End If
                    Else
                        If CurrentAddress < EEP_CH_PLAN_ADR _
                        Or CurrentAddress > MAX_V2_TX_EEPROM_SIZE Then
                            Return False
                        End If
                    End If

                    '-----------------------------------
                    'reading data and expanding it to PageDataEeprom
                    PageDataIndex = Val("&H" & Mid(strRecord, 4, 4) & "&") And (MAX_TX_EEPROM_PAGE - 1)
                    ' The page position is the low five bits of the address, so a record at &H0210
                    ' starts at position 16 of its 32-value page and one at &H0200 at position 0.
                    For ii As Integer = 0 To nRow - 1
                        'reading strRecord
                        PageDataEeprom(PageDataIndex) = Val("&H" & Mid(strRecord, 10 + ii * 2, 2) & "&")

                        PageDataIndex = PageDataIndex + 1
                        'when it becomes 32 bytes (one page)
                        If PageDataIndex = MAX_TX_EEPROM_PAGE Then
                            PageDataIndex = 0
                            ' Position 32 means the page is full. Example: a 16-byte record at
                            ' &H0210 fills positions 16 to 31; on its last byte CurrentAddress is
                            ' still &H021F, so StartAddress = &H021F - 31 = &H0200 when
                            ' OffsetAddress is 0.
                            StartAddress = OffsetAddress * &H10000 + CurrentAddress - (MAX_TX_EEPROM_PAGE - 1)
                            Eeprom(UBound(Eeprom)).PageStartAddress = StartAddress

                            'substituting 32 bytes
                            For hh As Short = 0 To UBound(PageDataEeprom)
                                ' Copies the buffer into the last element and refills the buffer
                                ' with &HFF, so the next page starts blank.
                                Eeprom(UBound(Eeprom)).data(hh) = PageDataEeprom(hh)
                                PageDataEeprom(hh) = &HFF
                            Next hh

                            'adds a new page
                            ReDim Preserve Eeprom(UBound(Eeprom) + 1)
                            ' The grown element needs Initialize before use; it becomes the page
                            ' now being filled, which the end-of-file record later flushes.
                            Eeprom(UBound(Eeprom)).Initialize()

                        End If
                        ' CurrentAddress advances only after the page check, which is why the
                        ' start address above subtracts 31 rather than 32.
                        CurrentAddress = CurrentAddress + 1
                    Next
                    '-----------------------------------
                    '-----------------------------------

                Case &H1
                    ' End-of-file record: CurrentAddress is one past the last byte and
                    ' PageDataIndex is that address's position in its page, so their difference is
                    ' the page start. Example: a last byte at &H0205 gives CurrentAddress &H0206
                    ' and PageDataIndex 6, so StartAddress is &H0200.
                    StartAddress = OffsetAddress * &H10000 + CurrentAddress - PageDataIndex
                    Eeprom(UBound(Eeprom)).PageStartAddress = StartAddress

                    'substituting 32 bytes
                    For hh As Short = 0 To UBound(PageDataEeprom)
                        Eeprom(UBound(Eeprom)).data(hh) = PageDataEeprom(hh)
                        PageDataEeprom(hh) = &HFF
                    Next hh

                    '-----------------------------------
                    'exception - works with addresses only
                    'substracts last page
                    If tgt = TARGET_DWT_B01 _
                    Or tgt = TARGET_DWT_P01 _
                    Or tgt = TARGET_DWR_S01D Then

                        ' If data ran up to the top of the EEPROM, the last full page was already
                        ' flushed and the element added after it holds only &HFF; CurrentAddress
                        ' is then past the limit, for example &H2000 after a byte at &H1FFF, so
                        ' that empty trailing element is removed.
                        If CurrentAddress > &HFFF Then
                            ReDim Preserve Eeprom(UBound(Eeprom) - 1)
                        End If
                    Else
                        If CurrentAddress > MAX_V2_TX_EEPROM_SIZE Then
                            ReDim Preserve Eeprom(UBound(Eeprom) - 1)
                        End If
                    End If
                    '-----------------------------------
                    '-----------------------------------

                    PageDataIndex = 0
                ' Other record types, such as 02 or 05, are skipped.
                Case Else
            End Select
        Loop
        ' Without a type 01 record, the bytes of a partly filled last page stay in PageDataEeprom
        ' and never reach Eeprom.
        Return True

Err_Exception:
        ' Runtime errors and unknown selectors land here; Eeprom keeps whatever pages were built
        ' before the failure.
        Read_Resource_Channel_Plan = False
    End Function

    'Reads resource files for the main CPU and the RM CPU
    Public Function Read_Resource_CPU(ByVal tgt As Short, ByVal type As Integer) As Boolean
        ' Builds FlashRom as a byte image indexed by absolute address, one 256-value page per
        ' element, with ReadFlashRom grown alongside to the same page count. Only TARGET_DWM_01
        ' with TYPE_MAIN_CPU or TYPE_RM_CPU selects a resource.
        On Error GoTo Err_Exception

        ReDim FlashRom(0)
        FlashRom(0).Initialize()
        ReDim ReadFlashRom(0)
        ReadFlashRom(0).Initialize()

        ' initialise arrays.
        For hh As Short = 0 To UBound(PageData)
            ' Page 0 of FlashRom starts as &HFF and page 0 of ReadFlashRom as 0; pages added later
            ' are &HFF in both.
            PageData(hh) = &HFF
            FlashRom(0).data(hh) = PageData(hh)
            ReadFlashRom(0).data(hh) = 0
        Next hh

        '=========================================
        '       initializes variables
        '=========================================
        OffsetAddress = 0
        PageDataIndex = 0
        CurrentAddress = 0
        StartAddress = 0
        Dim strRecord As String = ""
        Dim lngIndex As Long = 1
        Dim lngBackGetSize As Long = 0
        Dim strResource As String

        Select Case tgt
            Case TARGET_DWM_01
                Select Case type
                    Case TYPE_MAIN_CPU
                        strResource = My.Resources.Resource1.DWM_01_CPU_V1_21_120528B
                    Case TYPE_RM_CPU
                        strResource = My.Resources.Resource1.DWT_B01_RM_111130A
                    Case Else
                        GoTo Err_Exception
                End Select
            Case Else
                GoTo Err_Exception
        End Select

        Dim nRow As Short
        Dim recordType As Short

        Do Until IsReadComplete(strResource, strRecord, lngIndex, lngBackGetSize)
            'Checking types
            recordType = Val("&H" & Mid(strRecord, 8, 2) & "&")

            Select Case recordType
                Case &H2
                    ' Type 02 is an extended segment address, stored already multiplied by 16: a
                    ' value of &H1000 gives an offset of &H10000.
                    OffsetAddress = Val("&H" & Mid(strRecord, 10, 4) & "&") * &H10 'for main processor
                Case &H0
                    'reading nRow
                    nRow = Val("&H" & Mid(strRecord, 2, 2) & "&")
                    'reading nAddress
                    CurrentAddress = Val("&H" & Mid(strRecord, 4, 4) & "&") + OffsetAddress

                    ' For each byte, pages are added until the one holding CurrentAddress exists.
                    ' Example: address &H1234 lies in page &H12 = 18, so elements up to index 18
                    ' are created, and pages no record touches stay all &HFF.
                    For ii As Integer = 0 To nRow - 1
                        'adds a new page
                        ' outside flash? increase it.
                        Do While UBound(FlashRom) < CurrentAddress \ 256
                            ' Adds a new page
                            ReDim Preserve FlashRom(UBound(FlashRom) + 1)
                            FlashRom(UBound(FlashRom)).Initialize()
                            ReDim Preserve ReadFlashRom(UBound(ReadFlashRom) + 1)
                            ReadFlashRom(UBound(ReadFlashRom)).Initialize()

                            ' set all values as &H0FF.
                            For hh As Short = 0 To 255
                                FlashRom(UBound(FlashRom)).data(hh) = &HFF
                                ReadFlashRom(UBound(ReadFlashRom)).data(hh) = &HFF
                            Next hh

                            ' set start address.
                            FlashRom(UBound(FlashRom)).PageStartAddress = UBound(FlashRom) * 256
                            ' Each page records its start as index times 256; page 0 keeps the
                            ' default 0, which matches.
                            ReadFlashRom(UBound(ReadFlashRom)).PageStartAddress = UBound(ReadFlashRom) * 256
                        Loop

                        ' breaks the record into data strections one by one
                        ' saves strections into FlashRom
                        '    data (0) = &H0A, data (1) = &H01, data (2) = &H32, data (3) = &H00,...
                        FlashRom(CurrentAddress \ 256).data((CurrentAddress \ &H1) Mod &H100) = Val("&H" & Mid(strRecord, 10 + ii * 2, 2) & "&")
                        'adds the address
                        CurrentAddress = CurrentAddress + 1
                    Next
                ' Types 01, 04 and all others are ignored, so reading stops only when the text
                ' runs out of lines.
                Case Else
            End Select
        Loop
        Return True

Err_Exception:
        ' On error FlashRom and ReadFlashRom keep the pages built so far and the function returns
        ' False.
        Read_Resource_CPU = False
    End Function

    ''' <summary>
    ''' Builds FlashRom as 256-value pages in record order, the way Read_Resource_Channel_Plan
    ''' builds 32-value pages, but with no address range check and no removal of a trailing page; a
    ''' runtime error returns False.
    ''' </summary>
    Public Function Read_Resource_FPGA() As Boolean
        Dim nRow As Short
        Dim type As Short

        Dim strResource As String = ""
        Dim strRecord As String = ""
        Dim lngIndex As Long = 1
        Dim lngBackGetSize As Long = 0

        On Error GoTo Err_Exception

        ReDim FlashRom(0)
        FlashRom(0).Initialize()

        ' initialises the array
        For hh As Short = 0 To UBound(PageData)
            PageData(hh) = &HFF
            FlashRom(0).data(hh) = PageData(hh)
        Next hh

        '=========================================
        '       initialises variables
        '=========================================
        OffsetAddress = 0
        PageDataIndex = 0
        CurrentAddress = 0
        StartAddress = 0

        Do Until IsReadComplete(strResource, strRecord, lngIndex, lngBackGetSize)

            'Checking types
            type = Val("&H" & Mid(strRecord, 8, 2) & "&")

            Select Case type
                ' As in the channel-plan reader, type 04 sets the upper address and restarts page
                ' position and address at 0.
                Case &H4
                    OffsetAddress = Val("&H" & Mid(strRecord, 10, 4) & "&")
                    PageDataIndex = 0
                    CurrentAddress = 0
                Case &H0
                    'reading nRow
                    nRow = Val("&H" & Mid(strRecord, 2, 2) & "&")
                    'reading nAddress
                    CurrentAddress = Val("&H" & Mid(strRecord, 4, 4) & "&")

                    'if PageDataIndex = 255, this is an exception to be able to write data to FlashRom
                    PageDataIndex = Val("&H" & Mid(strRecord, 4, 4) & "&") And &HFF

                    ' The page position is the low byte of the address, so a record at &H1210
                    ' starts at position &H10; bytes go into PageData until position 256 completes
                    ' the page.
                    For ii As Integer = 0 To nRow - 1
                        'reading strRecord
                        PageData(PageDataIndex) = Val("&H" & Mid(strRecord, 10 + ii * 2, 2) & "&")
                        'adds the address
                        PageDataIndex = PageDataIndex + 1

                        If PageDataIndex = &H100 Then
                            PageDataIndex = 0
                            ' Example: a record whose last byte sits at &H12FF completes the page
                            ' while CurrentAddress is still &H12FF, so StartAddress = &H12FF -
                            ' &HFF = &H1200, plus OffsetAddress times &H10000.
                            StartAddress = OffsetAddress * &H10000 + CurrentAddress - &HFF
                            FlashRom(UBound(FlashRom)).PageStartAddress = StartAddress

                            'REPLACE
                            For hh As Short = 0 To UBound(PageData)
                                FlashRom(UBound(FlashRom)).data(hh) = PageData(hh)
                                PageData(hh) = &HFF
                            Next hh

                            'adds new Page
                            ReDim Preserve FlashRom(UBound(FlashRom) + 1)
                            FlashRom(UBound(FlashRom)).Initialize()
                        End If
                        CurrentAddress = CurrentAddress + 1
                    Next

                Case &H1
                    ' CurrentAddress minus PageDataIndex is the start of the partly filled page;
                    ' the last element is overwritten with it and no new element is added.
                    StartAddress = OffsetAddress * &H10000 + CurrentAddress - PageDataIndex

                    FlashRom(UBound(FlashRom)).PageStartAddress = StartAddress
                    'REPLACE
                    For hh As Short = 0 To UBound(PageData)
                        FlashRom(UBound(FlashRom)).data(hh) = PageData(hh)
                        PageData(hh) = &HFF
                    Next hh
                    PageDataIndex = 0
            End Select
        Loop
        Return True

Err_Exception:
        Read_Resource_FPGA = False
    End Function

    ''' <summary>
    ''' Returns True when no LF remains at or after pStartIndex; otherwise returns False with the
    ''' next line in pTmp and pStartIndex moved past its LF. pBackGetSize receives the line length
    ''' including its terminator.
    ''' </summary>
    Private Function IsReadComplete(ByRef pStrRsrc As String, _
                                    ByRef pTmp As String, _
                                    ByRef pStartIndex As Long, _
                                    ByRef pBackGetSize As Long) As Boolean
        Dim lngLastIndex As Long

        ' InStr returns 0 when no LF follows, which ends reading; CInt limits the start position
        ' to Integer range.
        lngLastIndex = InStr(CInt(pStartIndex), pStrRsrc, vbLf)

        ' Example: in "AB" & vbCrLf & "CD" & vbCrLf starting at 1, the LF is at 4, so pBackGetSize
        ' is 4, pTmp becomes "AB" and the next start is 5.
        pBackGetSize = lngLastIndex - pStartIndex + 1

        If lngLastIndex > 0 Then
            ' Dropping two characters removes the CR and LF of a CRLF line; a line ending in LF
            ' alone would lose its last data character, and a final line without an LF is never
            ' returned.
            pTmp = Mid(pStrRsrc, pStartIndex, pBackGetSize - 2)

            pStartIndex = pStartIndex + pBackGetSize

            IsReadComplete = False
        Else
            IsReadComplete = True
        End If
    End Function
End Module
