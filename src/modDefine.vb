''' <summary>
''' Shared definitions for a serial-port updater: numeric codes for messages, errors, commands,
''' targets and channel plans, serial settings, registry names used to find a USB device's port,
''' page sizes for EEPROM and flash images, and public fields holding state shared between modules.
''' The page structures stData and stEepromData, and the arrays FlashRom, ReadFlashRom and Eeprom
''' built from them, are filled by the resource readers in modFile, which rebuild those arrays from
''' scratch on each call. An element of either structure must have Initialize called before its data
''' array is indexed.
''' </summary>
Module modDefine
    'updater version
    Public Const STR_GUI_VERSION As String = "1.01"
    Public Const STR_VER_DATE As String = "120529A"

    '**************
    'DEF_Target
    Public Const DEF_TARGET As Short = 4

    'CH_PLan
    'Com Port Status
    Public ComStatus As Short

    'Parity
    Public Const ParityODD = "38400,O,8,1"
    ''' <summary>
    ''' Both settings strings use the baud,parity,data bits,stop bits form and differ only in the
    ''' parity letter, O for odd and N for none.
    ''' </summary>
    Public Const ParityNONE = "38400,N,8,1"

    'Update
    Public ReadRequestByteCount As Integer

    'Message 
    Public Const MSG_UNABLECONNECT As Short = 1
    Public Const MSG_COMPLETE As Short = 3

    ''' <summary>
    ''' No constant here has the value 2, 4 to 8 or 10, so message codes are not a dense range and
    ''' can't serve directly as indexes into a consecutive table.
    ''' </summary>
    Public Const MSG_DESTINATION_ERROR As Short = 9
    Public Const MSG_VERSION As Short = 11
    Public Const MSG_ABLECONNECT As Short = 12
    Public Const MSG_REWRITE_START As Short = 13
    Public Const MSG_REWRITE_COMPLETE As Short = 14

    'Errors
    Public Const MSG_ERR_COMPORT_OPEN As Short = 20
    ''' <summary>
    ''' Error codes run consecutively from 20 to 39, grouped by the part being handled (channel
    ''' plan, FPGA, RM, CPU), then jump to 100 to 102 for general failures.
    ''' </summary>
    Public Const MSG_ERR_CH_DEST As Short = 21
    Public Const MSG_ERR_CH_READ As Short = 22
    Public Const MSG_ERR_CH_WRITE As Short = 23
    Public Const MSG_ERR_FPGA_READ As Short = 24
    Public Const MSG_ERR_FPGA_ERASE As Short = 25
    Public Const MSG_ERR_FPGA_WRITE As Short = 26
    Public Const MSG_ERR_FPGA_READ_FLASHTYPE As Short = 27
    Public Const MSG_ERR_RM_READ As Short = 28
    Public Const MSG_ERR_RM_ERASE As Short = 29
    Public Const MSG_ERR_RM_WRITE As Short = 30
    Public Const MSG_ERR_RM_READ_FLASHTYPE As Short = 31
    Public Const MSG_ERR_CPU_READ As Short = 32
    Public Const MSG_ERR_CPU_VERIFY As Short = 33
    Public Const MSG_ERR_CPU_WRITE As Short = 34
    Public Const MSG_ERR_CPU_BOOT1 As Short = 35
    Public Const MSG_ERR_CPU_BOOT2 As Short = 36
    Public Const MSG_ERR_CPU_READ_FLASH As Short = 37
    Public Const MSG_ERR_RESOURCE_READ As Short = 38
    Public Const MSG_ERR_CPU_ERASE As Short = 39
    Public Const MSG_ERR_CONNECT As Short = 100
    Public Const MSG_ERR_DESTINATION As Short = 101
    Public Const MSG_ERR_UPDATE As Short = 102
    ''' <summary>
    ''' MSG_VERSION_DETAIL sits in the 100 range beside the general errors even though it is a
    ''' message code, so a range test such as code &gt;= 100 would also catch it.
    ''' </summary>
    Public Const MSG_VERSION_DETAIL As Short = 103

    'Messege output
    Public Const MSG_COMPLETE_DWT_B01 As Short = 110
    ''' <summary>
    ''' Completion codes 110 to 115 follow the same order as TARGET_ values 1 to 6, so each equals
    ''' 109 plus its target value; for example TARGET_DWM_01 = 4 pairs with MSG_COMPLETE_DWM_01 =
    ''' 113.
    ''' </summary>
    Public Const MSG_COMPLETE_DWR_S01D As Short = 111
    Public Const MSG_COMPLETE_DWT_P01 As Short = 112
    Public Const MSG_COMPLETE_DWM_01 As Short = 113
    Public Const MSG_COMPLETE_DWT_B01_E As Short = 114
    Public Const MSG_COMPLETE_DWT_P01_E As Short = 115

    'command
    Public Const CHANNEL_PLAN As Short = 4
    ''' <summary>
    ''' Command codes leave 7 unused; CHANNEL_PLAN has the same value, 4, as DEF_TARGET and
    ''' TARGET_DWM_01, so a bare 4 does not tell which of these is meant.
    ''' </summary>
    Public Const CHANNEL_PLAN_RX1 As Short = 5
    Public Const CHANNEL_PLAN_RX2 As Short = 6
    Public Const ENTER_BOOT_LOADER As Short = 8
    Public Const ENTER_APPLY As Short = 9

    'Target
    Public Const TARGET_DWT_B01 As Short = 1
    ''' <summary>
    ''' Target values are also the tgt argument of the modFile readers, which accept only
    ''' TARGET_DWM_01 and return False for every other target.
    ''' </summary>
    Public Const TARGET_DWR_S01D As Short = 2
    Public Const TARGET_DWT_P01 As Short = 3
    Public Const TARGET_DWM_01 As Short = 4
    Public Const TARGET_DWT_B01_E As Short = 5
    Public Const TARGET_DWT_P01_E As Short = 6

    'Port Open
    Public Const MAX_PORT_OPEN As Short = 10

    Public Const MAX_SEND_RETRY As Short = 10

    'DWT-B01,02'Mic Kind
    Public Const KIND_DWT_B01 As Short = 1
    ''' <summary>
    ''' KIND_ values equal the first four TARGET_ values, so a target of 1 to 4 maps to its kind
    ''' without a table; the two _E targets, 5 and 6, have no KIND_ or STR_ counterpart.
    ''' </summary>
    Public Const KIND_DWR_S01D As Short = 2
    Public Const KIND_DWT_P01 As Short = 3
    Public Const KIND_DWM_01 As Short = 4

    'STRING KIND
    Public Const STR_DWT_B01 As String = "DWT-B01"
    Public Const STR_DWR_S01D As String = "DWR-S01D"
    Public Const STR_DWT_P01 As String = "DWT-P01"
    Public Const STR_DWM_01 As String = "DWM-01"

    'Version of resource
    Public Const VERSION_DWT_B01 As String = "1.21"
    Public Const VERSION_DWR_S01D As String = "1.10"
    Public Const VERSION_DWT_P01 As String = "1.21"
    Public Const VERSION_DWM_01 As String = "1.21"

    Public Const VERSION_DWT_B01_E As String = "2.11"
    Public Const VERSION_DWT_P01_E As String = "2.11"

    '**************
    'Registory Path
    Public Const PATH_REG As String = "SYSTEM\CurrentControlSet\Enum\USB"
    ''' <summary>
    ''' Windows lists each USB vendor/product pair as a subkey of PATH_REG, with one subkey per
    ''' device instance beneath it. Each PATH_ fragment begins and ends with a backslash, so joining
    ''' PATH_REG, a fragment, an instance name and PATH_DEVICE_PARAM gives a full key path without
    ''' extra separators.
    ''' </summary>
    Public Const PATH_DWT_B01 As String = "\Vid_054c&Pid_0363" & "\"
    Public Const PATH_DWR_S01D As String = "\Vid_054c&Pid_0364" & "\"
    Public Const PATH_DWT_P01 As String = "\Vid_054c&Pid_03d2" & "\"
    Public Const PATH_DWM_01 As String = "\Vid_054c&Pid_03f5" & "\"
    Public Const PATH_DWT_B01_E As String = "\Vid_054c&Pid_04c5" & "\"
    Public Const PATH_DWT_P01_E As String = "\Vid_054c&Pid_04ec" & "\"
    Public Const PATH_DEVICE_PARAM As String = "\Device Parameters"
    Public Const STR_DEVICE_DESC As String = "DeviceDesc"
    ''' <summary>
    ''' The PortName value under Device Parameters holds the COM port name such as COM3, while
    ''' DeviceDesc sits on the instance key itself.
    ''' </summary>
    Public Const STR_PORTNAME As String = "PortName"

    ''' <summary>
    ''' Descriptor texts for the transmitter, receiver and microphone classes; they are exact
    ''' strings, so any change in spelling or spacing changes what equals them.
    ''' </summary>
    Public Const STR_DEVICE_DESCRIPTOR_TX As String = "Sony Digital Wireless Transmitter"   'specified for BodyPak Transmitter
    Public Const STR_DEVICE_DESCRIPTOR_RX As String = "Sony Digital Wireless Receiver"      'specified for BodyPak Receiver
    Public Const STR_DEVICE_DESCRIPTOR_MIC As String = "Sony Digital Wireless Microphone"   'specified for Microhone

    'Device Type
    Public Const TYPE_CH_PLAN_CE3338 As Short = 10      'CE33-38
    ''' <summary>
    ''' Device type codes 10 to 18 are the type argument of Read_Resource_Channel_Plan, where each
    ''' selects one embedded channel-plan resource; any other value makes that function return
    ''' False.
    ''' </summary>
    Public Const TYPE_CH_PLAN_CE4248 As Short = 11      'CE42-48
    Public Const TYPE_CH_PLAN_CE5157 As Short = 12      'CE51-57
    Public Const TYPE_CH_PLAN_CE6267 As Short = 13      'CE62-67
    Public Const TYPE_CH_PLAN_U1424 As Short = 14      'U14-25
    Public Const TYPE_CH_PLAN_U3040 As Short = 15      'U30-41
    Public Const TYPE_CH_PLAN_U4250 As Short = 16      'U42-51
    Public Const TYPE_CH_PLAN_JB As Short = 17          'JB
    Public Const TYPE_CH_PLAN_J1234B As Short = 18      'J B1

    'PROCESSOR
    Public Const TYPE_MAIN_CPU = 0
    ''' <summary>
    ''' Processor types are the type argument of Read_Resource_CPU: 0 picks the main CPU image and 1
    ''' the RM image. Declared without As, they infer Integer, matching that parameter.
    ''' </summary>
    Public Const TYPE_RM_CPU = 1

    'STRING CHANNEL PLAN
    Public Const STR_CE3338 As String = "CE3338"
    ''' <summary>
    ''' Channel-plan group names, one per TYPE_CH_PLAN_ code, spelled as in those constant names.
    ''' </summary>
    Public Const STR_CE4248 As String = "CE4248"
    Public Const STR_CE5157 As String = "CE5157"
    Public Const STR_CE6267 As String = "CE6267"
    Public Const STR_U3040 As String = "U3040"
    Public Const STR_U4250 As String = "U4250"
    Public Const STR_U1424 As String = "U1424"
    Public Const STR_JB As String = "JB"
    Public Const STR_J1234B As String = "J1234B"

    'CHANNEL PLAN
    Public Const CH_PLAN_CE33 As Short = 41
    ''' <summary>
    ''' Channel-plan codes are not ordered by band: the CE33 to CE38 group is 41 to 43 while CE42 to
    ''' CE48 is 37 to 39, and the J codes are 65, 66, 68 and 72, so look codes up by name rather
    ''' than by arithmetic on neighbours.
    ''' </summary>
    Public Const CH_PLAN_CE36 As Short = 42
    Public Const CH_PLAN_CE38 As Short = 43
    Public Const CH_PLAN_CE42 As Short = 37
    Public Const CH_PLAN_CE45 As Short = 38
    Public Const CH_PLAN_CE48 As Short = 39
    Public Const CH_PLAN_CE51 As Short = 45
    Public Const CH_PLAN_CE54 As Short = 46
    Public Const CH_PLAN_CE57 As Short = 47
    Public Const CH_PLAN_CE62 As Short = 33
    Public Const CH_PLAN_CE67 As Short = 35
    Public Const CH_PLAN_U1416 As Short = 25
    Public Const CH_PLAN_U1820 As Short = 26
    Public Const CH_PLAN_U2224 As Short = 27
    Public Const CH_PLAN_U3032 As Short = 17
    Public Const CH_PLAN_U3436 As Short = 18
    Public Const CH_PLAN_U3840 As Short = 19
    Public Const CH_PLAN_U4244 As Short = 20
    Public Const CH_PLAN_U4648 As Short = 21
    Public Const CH_PLAN_U5052 As Short = 22
    Public Const CH_PLAN_J1 As Short = 65
    Public Const CH_PLAN_J2 As Short = 66
    Public Const CH_PLAN_J3 As Short = 68
    Public Const CH_PLAN_J4 As Short = 72
    Public Const CH_PLAN_JB As Short = 3


    Public Const STYLE_BLOCKS = 1
    Public Const STYLE_CONTINUOUS = 2
    Public Const STYLE_MARQUEE = 3

    ''' <summary>
    ''' Lowest EEPROM address, &amp;H200 (512), that a channel-plan data record may target;
    ''' Read_Resource_Channel_Plan returns False for any record starting lower.
    ''' </summary>
    Public Const EEP_CH_PLAN_ADR As Integer = &H200

    'V2 IRID
    Public Const CMD_READ_MAIN_EEPROM_PAGE As Byte = &H7
    Public Const CMD_WRITE_MAIN_EEPROM_PAGE As Byte = &H8
    Public Const CMD_TX_READ_EEPROM_PAGE As Byte = &H9
    'RX1 V2 IRID
    Public Const CMD_RX1_READ_EEPROM_PAGE As Byte = &H1D

    ''' <summary>
    ''' MAIN_CPU_PAGE_SIZE, &amp;H100 = 256, sizes stData.data to indexes 0 to 255, matching the
    ''' 256-value pages the CPU and FPGA readers build; MAIN_CPU_APL_SIZE_MAX is &amp;H1E0 = 480.
    ''' </summary>
    Public Const MAIN_CPU_APL_SIZE_MAX As Integer = &H1E0
    Public Const MAIN_CPU_PAGE_SIZE As Integer = &H100

    'returns state by communicating
    Public Const RCV_ACK As Short = 0
    ''' <summary>
    ''' RCV_ACK and RCV_FAIL share the values 0 and 1 with Sts_Send and Sts_Wait, so the two sets
    ''' must not be mixed in one variable.
    ''' </summary>
    Public Const RCV_FAIL As Short = 1
    'Transmission state
    Public Const Sts_Send As Short = 0
    Public Const Sts_Wait As Short = 1
    Public Const Sts_RcvCR As Short = 2
    Public Const Sts_ACK As Short = 3
    Public Const Sts_NAK As Short = 4
    Public Const Sts_TimeOut As Short = 5

    'V1 TX EEPROM
    Public Const MAX_V1_TX_EEPROM_SIZE As Integer = 4095

    'V2 TX EEPROM
    Public Const MAX_V2_TX_EEPROM_SIZE As Integer = 8191

    'MAIN EEPROM
    Public Const MAX_MAIN_EEPROM_PAGE As Integer = 8

    'TX EEPROM
    Public Const MAX_TX_EEPROM_PAGE As Integer = 32

    Public ByteCount As Integer

    Public strSelectComPort As String = ""

    ''' <summary>
    ''' Starts as the text "Nothing", a real string rather than a null reference, so a test with Is
    ''' Nothing is False and a check must compare with the string "Nothing".
    ''' </summary>
    Public strSelectDestination As String = "Nothing"
    Public Target As Short
    Public TargetType As Short
    Public TmpTarget As Short

    ''' <summary>
    ''' VB declares arrays by upper bound, so RxBuffer(300) holds 301 bytes, indexes 0 to 300.
    ''' </summary>
    Public RxBuffer(300) As Byte
    Public RxReceivedIndex As Integer

    ''' <summary>
    ''' Read_Resource_CPU rebuilds FlashRom and ReadFlashRom with the same number of pages, so an
    ''' index valid in one is valid in the other; Read_Resource_FPGA rebuilds only FlashRom.
    ''' </summary>
    Public FlashRom() As stData
    Public ReadFlashRom() As stData

    ''' <summary>
    ''' Rebuilt by Read_Resource_Channel_Plan as 32-value pages, each carrying the address of its
    ''' first byte.
    ''' </summary>
    Public Eeprom() As stEepromData

    ''' <summary>
    ''' One 256-value flash page plus the address of its first byte. Values are Short although they
    ''' hold bytes, so &amp;HFF stays 255 rather than -1.
    ''' </summary>
    Public Structure stData
        Public PageStartAddress As Integer
        ''' <summary>
        ''' VBFixedArray only describes the size for legacy file I/O and does not allocate; data is
        ''' Nothing until Initialize runs, so every new element, including those added by ReDim
        ''' Preserve, needs Initialize before data is indexed.
        ''' </summary>
        <VBFixedArray(&HFF)> Public data() As Short
        Public Sub Initialize()
            ' Allocates indexes 0 to 255, all zero, replacing any earlier array; the readers then
            ' fill them with &HFF or resource bytes.
            ReDim data(MAIN_CPU_PAGE_SIZE - 1)
        End Sub
    End Structure

    ''' <summary>
    ''' Same layout as stData but with 32 values per page, the EEPROM page size MAX_TX_EEPROM_PAGE.
    ''' </summary>
    Public Structure stEepromData
        Public PageStartAddress As Integer
        <VBFixedArray(MAX_TX_EEPROM_PAGE - 1)> Public data() As Short
        Public Sub Initialize()
            ' Allocates indexes 0 to 31, all zero, replacing any earlier array.
            ReDim data(MAX_TX_EEPROM_PAGE - 1)
        End Sub 'Initialize
    End Structure
End Module
