Imports System.IO
Imports TelviZa.Core

''' <summary>
''' The data store's statistics, cuts, formatting and files, and the trigger conditions.
''' </summary>
Public Class CoreTests

    ''' <summary>
    ''' A fixed local base time keeps every timestamp predictable, so the export theory can spell
    ''' out its rows exactly.
    ''' </summary>
    Private Shared ReadOnly T0 As New Date(2026, 3, 1, 12, 0, 0, DateTimeKind.Local)

    ''' <summary>
    ''' Value is UnitValue times 1000 with range "m", as the meter would report it: 0.0125 V becomes
    ''' 12.5 with range m, and an infinite UnitValue stays infinite.
    ''' </summary>
    Private Shared Function Entry(ByVal Seconds As Double, ByVal UnitValue As Double) As DataStore.DataEntry
        Return New DataStore.DataEntry With {.DateTime = T0.AddSeconds(Seconds), .Value = UnitValue * 1000, .Range = "m", .Unit = "V", .UnitValue = UnitValue}
    End Function

    ''' <summary>
    ''' Entry i sits i*10 seconds after T0, so five values span 0 to 40 s.
    ''' </summary>
    Private Shared Function Store(ParamArray Values As Double()) As DataStore
        Dim S As New DataStore
        For i As Integer = 0 To Values.Length - 1
            S.AddEntry(Entry(i * 10, Values(i)))
        Next
        Return S
    End Function

    ''' <summary>The display uses the user's culture; expectations are written with ".".</summary>
    Private Shared Function Shown(ByVal Text As String) As String
        Return Text.Replace(".", TelviZa.App.SCul.NumberFormat.NumberDecimalSeparator)
    End Function

    ''' <summary>
    ''' Digits is the decimal place in the prefixed unit, and rounding is away from zero: 0.0123456
    ''' V is 12.3456 mV, shown as 12.346 mV; 0.9999996 V rounds to 1000.000 mV and is rescaled to
    ''' 1.000 V; 12.5 °C with 0 digits gives 13. NaN shows dashes and infinity shows OL.
    ''' </summary>
    <Theory>
    <InlineData(0.012345, "V", -3, "12.345 mV")>
    <InlineData(0.0123456, "V", -3, "12.346 mV")>
    <InlineData(-0.0025, "A", -3, "-2.500 mA")>
    <InlineData(1234.5, "Hz", -1, "1.2 kHz")>
    <InlineData(0.9999996, "V", -3, "1.000 V")>
    <InlineData(0.0, "V", -3, "0.000 V")>
    <InlineData(12.5, "°C", 0, "13 °C")>
    <InlineData(Double.NaN, "V", -3, "-.---")>
    <InlineData(Double.PositiveInfinity, "V", -3, "OL")>
    Public Sub UnitValueToStringScalesThenRounds(ByVal UnitValue As Double, ByVal Unit As String, ByVal Digits As Integer, ByVal Expected As String)
        Assert.Equal(Shown(Expected), DataStore.UnitValueToString(UnitValue, Unit, Digits))
    End Sub

    ''' <summary>
    ''' The rounding matches the display, but the result stays in the base unit: 1234.5 Hz at -1 is
    ''' 1.2 kHz, returned as 1200.
    ''' </summary>
    <Theory>
    <InlineData(0.0123456, -3, 0.012346)>
    <InlineData(0.0123456, -1, 0.0123)>
    <InlineData(1234.5, -1, 1200.0)>
    <InlineData(-47.26, 0, -47.0)>
    <InlineData(Double.PositiveInfinity, -1, Double.PositiveInfinity)>
    Public Sub RoundUnitValueStaysInBaseUnit(ByVal Value As Double, ByVal Digits As Integer, ByVal Expected As Double)
        Assert.Equal(Expected, DataStore.RoundUnitValue(Value, Digits), 12)
    End Sub

    <Fact>
    Public Sub ValueToStringShowsRangeAndOverload()
        ' ValueToString takes a value that is already prefixed, plus its range, and only joins
        ' them; infinity still gives OL.
        Assert.Equal(Shown("12.345 mV"), DataStore.ValueToString(12.345, "m", "V"))
        Assert.Equal("OL", DataStore.ValueToString(Double.PositiveInfinity, "m", "V"))
    End Sub

    <Fact>
    Public Sub StatisticsFollowUnitValueAndOverload()
        ' The infinite reading is at index 3, which is 30 s. It becomes Max, MaxNotInf skips it
        ' and takes 0.009, and it makes the Average infinite.
        Dim S As DataStore = Store(0.005, -0.002, 0.009, Double.PositiveInfinity, 0.004)
        Assert.Equal(-0.002, S.Min)
        Assert.Equal(T0.AddSeconds(10), S.MinOccoured)
        Assert.Equal(Double.PositiveInfinity, S.Max)
        Assert.Equal(T0.AddSeconds(30), S.MaxOccoured)
        Assert.Equal(0.009, S.MaxNotInf)
        Assert.Equal(Double.PositiveInfinity, S.Average)

        S = Store(0.001, 0.002, 0.003, 0.006)
        Assert.Equal(0.003, S.Average, 12)
        ' Entries are 10 s apart: the minute up to the last one (at 30 s) holds all four; an
        ' entry 90 s later leaves only itself in that minute.
        Assert.Equal(0.003, S.Average1Min, 12)
        S.AddEntry(Entry(120, 0.01))
        Assert.Equal(0.01, S.Average1Min, 12)
        ' (0.001 + 0.002 + 0.003 + 0.006 + 0.01) / 5 = 0.0044 over the whole store, while the
        ' minute window holds only the new entry.
        Assert.Equal(0.0044, S.Average, 12)
    End Sub

    <Fact>
    Public Sub EmptyStoreShowsDashes()
        ' After Clear, every statistic must format as dashes, as NaN does in the theory above, and
        ' no time of occurrence remains.
        Dim S As DataStore = Store(0.001, 0.002)
        S.Clear()
        Assert.Equal(0, S.Count)
        For Each V As Double In {S.Min, S.Max, S.MaxNotInf, S.Average, S.Average1Min}
            Assert.Equal("-.---", DataStore.UnitValueToString(V, "V", -3))
        Next
        Assert.Equal(Date.MinValue, S.MinOccoured)
    End Sub

    <Fact>
    Public Sub SecondaryIsNotedButNotStored()
        Dim S As New DataStore
        ' The Virtual Meter is built from a double's bytes. Only a frame whose secondary has a
        ' unit sets ContainsSecondary, and the stored entry keeps only the primary reading. Its
        ' time comes from the clock when AddEntry runs, because the frame carries none.
        S.AddEntry(New TelviZa.Devices.Virtual_Meter(BitConverter.GetBytes(1.5)))
        Assert.False(S.ContainsSecondary)
        Dim Frame As New TelviZa.Devices.Virtual_Meter(BitConverter.GetBytes(2.5))
        Frame.Secondary.Unit = "Hz"
        Dim Before As Date = Date.Now
        S.AddEntry(Frame)
        Assert.True(S.ContainsSecondary)
        Assert.Equal(2.5, S(1).UnitValue)
        Assert.Equal("V", S(1).Unit)
        Assert.True(S(1).DateTime >= Before)
    End Sub

    <Fact>
    Public Sub RegionsAddTheirOffsets()
        ' GetRegionData takes inclusive indices, so 2 to 6 gives five entries. A region of a
        ' region adds the offsets: 2 + 1 = 3.
        Dim S As DataStore = Store(1, 2, 3, 4, 5, 6, 7, 8)
        Dim Outer As DataStore = S.GetRegionData(2, 6)
        Assert.Equal(2, Outer.StartOffset)
        Assert.Equal({3.0, 4, 5, 6, 7}, Outer.Items.Select(Function(x) x.UnitValue))
        Assert.Equal(3.0, Outer.Min)
        Dim Inner As DataStore = Outer.GetRegionData(1, 3)
        Assert.Equal(3, Inner.StartOffset)
        Assert.Equal({4.0, 5, 6}, Inner.Items.Select(Function(x) x.UnitValue))
        ' Entries 10 s apart: the last 25 s are the entries at 50, 60 and 70 s.
        Dim Last As DataStore = S.GetLastData(TimeSpan.FromSeconds(25))
        ' The entries at 50, 60 and 70 s are indices 5 to 7, so the offset is 5.
        Assert.Equal(5, Last.StartOffset)
        Assert.Equal({6.0, 7, 8}, Last.Items.Select(Function(x) x.UnitValue))
    End Sub

    <Fact>
    Public Sub XmlRoundTripKeepsEverything()
        ' The values test a full-precision double, an overload, a negative minimum, and a UTC time
        ' with sub-millisecond ticks, so that precision, infinity and DateTimeKind must all
        ' survive the file.
        Dim S As DataStore = Store(0.012345678901234567, Double.PositiveInfinity, -0.1)
        S.AddEntry(New DataStore.DataEntry With {.DateTime = New Date(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc).AddTicks(1234567), .Value = 21.5, .Range = "", .Unit = "°C", .UnitValue = 21.5})
        Dim File As String = Path.GetTempFileName()
        Try
            S.SaveAsXml(File)
            ' LoadFromXml refills the store it is called on, as File > Open does with App.Data.
            Dim Loaded As DataStore = Store(9, 9, 9, 9, 9, 9)
            Loaded.LoadFromXml(File)
            Assert.Equal(S.Items, Loaded.Items)
            Assert.Equal(S.Items.Select(Function(x) x.DateTime.Kind), Loaded.Items.Select(Function(x) x.DateTime.Kind))
            Assert.Equal(-0.1, Loaded.Min)
            Assert.Equal(21.5, Loaded.MaxNotInf)
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub LoadingAForeignFileFailsAndKeepsTheStore()
        Dim File As String = Path.GetTempFileName()
        Try
            ' The root element is not the store's own, so loading must throw and leave both
            ' existing entries in place.
            IO.File.WriteAllText(File, "<Other/>")
            Dim S As DataStore = Store(1, 2)
            Assert.Throws(Of InvalidDataException)(Sub() S.LoadFromXml(File))
            Assert.Equal(2, S.Count)
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    ''' <summary>
    ''' Rows are joined with "|". Neither format goes through Shown, so both files must use "."
    ''' whatever the user's culture. CSV writes the raw fields with Infinity spelled out, and TXT
    ''' writes the formatted reading, or OL.
    ''' </summary>
    <Theory>
    <InlineData("csv", "DateTime,Value,Range,Unit,UnitValue|2026-03-01 12:00:00.000,12.5,m,V,0.0125|2026-03-01 12:00:10.000,Infinity,m,V,Infinity")>
    <InlineData("txt", "2026-03-01 12:00:00.000" & vbTab & "12.5 mV|2026-03-01 12:00:10.000" & vbTab & "OL")>
    Public Sub ExportsWriteOneRowPerReading(ByVal Format As String, ByVal Expected As String)
        Dim S As DataStore = Store(0.0125, Double.PositiveInfinity)
        Dim File As String = Path.GetTempFileName()
        Try
            If Format = "csv" Then S.SaveAsCsv(File) Else S.SaveAsTxt(File)
            Assert.Equal(Expected.Split("|"c), IO.File.ReadAllLines(File))
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    ''' <summary>
    ''' The threshold is 2.0. "Always" conditions look only at the new value. Rising fires only on a
    ''' step from below 2 to 2 or above, and Falling only on a step from 2 or above to below 2, so 3
    ''' to 2 is not falling.
    ''' </summary>
    <Theory>
    <InlineData(TriggerCondition.SameOrHigherAlways, 1.0, 2.0, True)>
    <InlineData(TriggerCondition.SameOrHigherAlways, 2.0, 3.0, True)>
    <InlineData(TriggerCondition.SameOrHigherAlways, 2.0, 1.999, False)>
    <InlineData(TriggerCondition.SameOrHigherRising, 1.999, 2.0, True)>
    <InlineData(TriggerCondition.SameOrHigherRising, 2.0, 3.0, False)>
    <InlineData(TriggerCondition.SameOrHigherRising, 1.0, 1.5, False)>
    <InlineData(TriggerCondition.LowerAlways, 1.0, 1.999, True)>
    <InlineData(TriggerCondition.LowerAlways, 1.0, 2.0, False)>
    <InlineData(TriggerCondition.LowerFalling, 2.0, 1.999, True)>
    <InlineData(TriggerCondition.LowerFalling, 1.0, 0.5, False)>
    <InlineData(TriggerCondition.LowerFalling, 3.0, 2.0, False)>
    Public Sub TriggerFiresAtAndAcrossItsThreshold(ByVal Condition As Integer, ByVal LastValue As Double, ByVal NewValue As Double, ByVal Fires As Boolean)
        Dim T As New Trigger With {.UnitValue = 2.0, .Condition = CType(Condition, TriggerCondition)}
        Assert.Equal(Fires, T.Check(LastValue, NewValue))
    End Sub

End Class
