Imports System.Globalization
Imports System.Resources
Imports DWM_01_Updater
Imports DWM_01_Updater.My.Resources
Imports Xunit

''' <summary>
''' The readers fill the shared Eeprom and FlashRom page arrays, which each test inspects right
''' after a read; the tests share that state, so each one reads again before it asserts.
''' </summary>
Public Class ReaderTests
    ''' <summary>Hands the readers one Intel HEX text in place of every resource.</summary>
    Private Class OneText
        Inherits ResourceManager
        Private ReadOnly text As String
        Public Sub New(ByVal text As String)
            Me.text = text
        End Sub
        Public Overrides Function GetString(ByVal name As String, ByVal culture As CultureInfo) As String
            Return text
        End Function
    End Class

    ''' <summary>
    ''' Setting Resource1's cached manager field makes every resource string the reader asks for the
    ''' given text, with spaces turned into CRLF so one string holds several records; the Finally
    ''' clears the field so later reads no longer get this text.
    ''' </summary>
    Private Shared Function ReadWith(ByVal hex As String, ByVal reader As Func(Of Boolean)) As Boolean
        Dim field = GetType(Resource1).GetField("resourceMan", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        field.SetValue(Nothing, New OneText(hex.Replace(" ", vbCrLf)))
        Try
            Return reader()
        Finally
            field.SetValue(Nothing, Nothing)
        End Try
    End Function

    <Fact>
    Public Sub ChannelPlanFillsPagesFrom0x200()
        ' This reads the program's own resource, not a ReadWith text.
        Assert.True(modFile.Read_Resource_Channel_Plan(TARGET_DWM_01, TYPE_CH_PLAN_CE3338))
        ' Four full pages, then the all-0xFF page the end record stores after a full page.
        Assert.Equal({&H200, &H220, &H240, &H260, &H280}, Eeprom.Select(Function(p) p.PageStartAddress))
        ' Page 1 starts at 0x220, so this checks the byte the plan stores at 0x221.
        Assert.Equal(41, Eeprom(1).data(1))
        Assert.All(Eeprom(4).data, Sub(b) Assert.Equal(&HFF, b))
    End Sub

    <Fact>
    Public Sub ChannelPlanRefusesALowRecordAndAnUnknownType()
        ' Both texts carry the same two data bytes, but the first places them at 0x01F0, below
        ' 0x200, and is refused, while the second places them at 0x0200 and is accepted; type 99
        ' matches no plan.
        Assert.False(ReadWith(":0201F00001020A :00000001FF ", Function() modFile.Read_Resource_Channel_Plan(TARGET_DWM_01, TYPE_CH_PLAN_CE3338)))
        Assert.True(ReadWith(":02020000010209 :00000001FF ", Function() modFile.Read_Resource_Channel_Plan(TARGET_DWM_01, TYPE_CH_PLAN_CE3338)))
        Assert.False(modFile.Read_Resource_Channel_Plan(TARGET_DWM_01, 99))
    End Sub

    <Fact>
    Public Sub CpuImageFillsPagesFromItsSegment()
        Assert.True(ReadWith(":020000020010EC :0200100001029B :00000001FF ", Function() modFile.Read_Resource_CPU(TARGET_DWM_01, TYPE_MAIN_CPU)))
        ' Segment 0x0010 moves the record at 0x0010 to 0x0110, on the second page.
        Assert.Equal({0, &H100}, FlashRom.Select(Function(p) p.PageStartAddress))
        ' The record's bytes 01 02 land at offsets 0x10 and 0x11 of that page, and offset 0x12,
        ' which no record wrote, stays 0xFF.
        Assert.Equal({1, 2, &HFF}, FlashRom(1).data.Skip(&H10).Take(3).Select(Function(b) CInt(b)))
        ' ReadWith has cleared the field by now, so this read uses the real resource and must
        ' leave exactly two pages.
        Assert.True(modFile.Read_Resource_CPU(TARGET_DWM_01, TYPE_RM_CPU))
        Assert.Equal(2, FlashRom.Length)
    End Sub
End Class
