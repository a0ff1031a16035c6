Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace Core
''' <summary>
''' The log: readings in the order they were recorded, with their statistics.
''' </summary>
''' <remarks>
''' The statistics are taken over UnitValue, so readings of one unit in different ranges compare
''' correctly. An overload reading is +Infinity: it makes Max (and Average) +Infinity, while
''' MaxNotInf keeps the largest finite reading. An empty store answers NaN for the numbers and
''' Date.MinValue for the times; UnitValueToString shows NaN as "-.---" like the empty labels.
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class DataStore

    ''' <summary>
    ''' One reading. Value is the shown number, Range its SI prefix ("m", "k", "" …) and UnitValue
    ''' the same reading in the base unit. An overload reading is +Infinity in both.
    ''' </summary>
    Friend Structure DataEntry
        Friend DateTime As Date
        Friend Value As Double
        Friend Range As String
        Friend Unit As String
        Friend UnitValue As Double
    End Structure

    ''' <summary>
    ''' The SI prefixes a value is scaled to, with their powers of ten. The order matters:
    ''' ScaleAndRound steps through them from small to large.
    ''' </summary>
    Private Shared ReadOnly Prefixes As String() = {"p", "n", "µ", "m", "", "k", "M", "G", "T"}
    Private Shared ReadOnly PrefixPowers As Integer() = {-12, -9, -6, -3, 0, 3, 6, 9, 12}

    ''' <summary>
    ''' The version written to and expected from the XML root element.
    ''' </summary>
    Private Const XmlVersion As String = "1"

    Private ReadOnly Entries As List(Of DataEntry)
    Private mContainsSecondary As Boolean
    Private mStartOffset As Integer

    ' Running statistics, kept up to date by AddEntry so the labels can read them on every frame.
    Private mMin, mMax, mMaxNotInf, Sum As Double
    Private mMinOccoured, mMaxOccoured As Date

    Friend Sub New()
        Entries = New List(Of DataEntry)
        Clear()
    End Sub

    Friend Sub New(ByVal Capacity As Integer)
        Entries = New List(Of DataEntry)(Capacity)
        Clear()
    End Sub

    Default Friend ReadOnly Property Item(ByVal Index As Integer) As DataEntry
        Get
            Return Entries(Index)
        End Get
    End Property

    ''' <summary>
    ''' The stored list itself, for reading.
    ''' </summary>
    Friend ReadOnly Property Items() As List(Of DataEntry)
        Get
            Return Entries
        End Get
    End Property

    Friend ReadOnly Property Count() As Integer
        Get
            Return Entries.Count
        End Get
    End Property

    ''' <summary>
    ''' Stores the frame's primary reading, dated now (the time it is recorded, not the time the
    ''' frame was read: a manual trigger records the last frame later). A frame with a secondary
    ''' reading sets ContainsSecondary; the secondary reading itself is not stored.
    ''' </summary>
    Friend Sub AddEntry(ByVal Frame As Devices.Device)
        Dim Entry As DataEntry = Frame.Primary
        Entry.DateTime = Date.Now
        If Not String.IsNullOrEmpty(Frame.Secondary.Unit) Then mContainsSecondary = True
        AddEntry(Entry)
    End Sub

    Friend Sub AddEntry(ByVal Entry As DataEntry)
        Entries.Add(Entry)
        Dim V As Double = Entry.UnitValue
        If Entries.Count = 1 Then
            mMin = V : mMax = V : Sum = V
            mMinOccoured = Entry.DateTime : mMaxOccoured = Entry.DateTime
        Else
            Sum += V
            ' The first time a minimum or maximum is reached is kept.
            If V < mMin Then mMin = V : mMinOccoured = Entry.DateTime
            If V > mMax Then mMax = V : mMaxOccoured = Entry.DateTime
        End If
        If Not Double.IsInfinity(V) AndAlso (Double.IsNaN(mMaxNotInf) OrElse V > mMaxNotInf) Then mMaxNotInf = V
    End Sub

    ''' <summary>
    ''' Empties the store and its statistics. StartOffset stays.
    ''' </summary>
    Friend Sub Clear()
        Entries.Clear()
        mContainsSecondary = False
        mMin = Double.NaN : mMax = Double.NaN : mMaxNotInf = Double.NaN : Sum = 0
        mMinOccoured = Date.MinValue : mMaxOccoured = Date.MinValue
    End Sub

    ''' <summary>
    ''' The smallest UnitValue; NaN when empty.
    ''' </summary>
    Friend ReadOnly Property Min() As Double
        Get
            Return mMin
        End Get
    End Property

    ''' <summary>
    ''' The largest UnitValue, +Infinity once an overload was stored; NaN when empty.
    ''' </summary>
    Friend ReadOnly Property Max() As Double
        Get
            Return mMax
        End Get
    End Property

    ''' <summary>
    ''' The largest finite UnitValue; NaN when there is none.
    ''' </summary>
    Friend ReadOnly Property MaxNotInf() As Double
        Get
            Return mMaxNotInf
        End Get
    End Property

    ''' <summary>
    ''' The mean of all UnitValues (+Infinity once an overload was stored); NaN when empty.
    ''' </summary>
    Friend ReadOnly Property Average() As Double
        Get
            If Entries.Count = 0 Then Return Double.NaN
            Return Sum / Entries.Count
        End Get
    End Property

    ''' <summary>
    ''' The mean of the UnitValues of the minute up to the last entry (its time, not the clock,
    ''' so a paused or loaded log still has one); NaN when empty.
    ''' </summary>
    Friend ReadOnly Property Average1Min() As Double
        Get
            If Entries.Count = 0 Then Return Double.NaN
            Dim Since As Date = Entries(Entries.Count - 1).DateTime.AddMinutes(-1)
            Dim Total As Double = 0, N As Integer = 0
            For Index As Integer = Entries.Count - 1 To 0 Step -1
                If Entries(Index).DateTime < Since Then Exit For
                Total += Entries(Index).UnitValue : N += 1
            Next
            Return Total / N
        End Get
    End Property

    ''' <summary>
    ''' When Min was first reached; Date.MinValue when empty.
    ''' </summary>
    Friend ReadOnly Property MinOccoured() As Date
        Get
            Return mMinOccoured
        End Get
    End Property

    ''' <summary>
    ''' When Max was first reached; Date.MinValue when empty.
    ''' </summary>
    Friend ReadOnly Property MaxOccoured() As Date
        Get
            Return mMaxOccoured
        End Get
    End Property

    ''' <summary>
    ''' True once a frame with a secondary reading was added (MainForm widens the log's columns).
    ''' </summary>
    Friend ReadOnly Property ContainsSecondary() As Boolean
        Get
            Return mContainsSecondary
        End Get
    End Property

    ''' <summary>
    ''' The position of this store's first entry in the store it was cut from (0 for a whole log).
    ''' </summary>
    Friend ReadOnly Property StartOffset() As Integer
        Get
            Return mStartOffset
        End Get
    End Property

    ''' <summary>
    ''' The entries from StartIndex to EndIndex, both included, as a new store. Its StartOffset
    ''' adds StartIndex to this store's, so a cut of a cut still knows its outer position. An end
    ''' past the last entry stops there (the chart's pixel-to-index rounding can reach Count).
    ''' </summary>
    Friend Function GetRegionData(ByVal StartIndex As Integer, ByVal EndIndex As Integer) As DataStore
        EndIndex = Math.Min(EndIndex, Entries.Count - 1)
        Dim Store As New DataStore(Math.Max(EndIndex - StartIndex + 1, 0))
        For Index As Integer = StartIndex To EndIndex
            Store.AddEntry(Entries(Index))
        Next
        Store.mStartOffset = mStartOffset + StartIndex
        Return Store
    End Function

    ''' <summary>
    ''' The entries of the given span up to the last entry's time, as a new store with its
    ''' StartOffset set like GetRegionData's.
    ''' </summary>
    Friend Function GetLastData(ByVal Range As TimeSpan) As DataStore
        If Entries.Count = 0 Then Return GetRegionData(0, -1)
        Dim Since As Date = Entries(Entries.Count - 1).DateTime - Range
        Dim First As Integer = Entries.Count - 1
        While First > 0 AndAlso Entries(First - 1).DateTime >= Since
            First -= 1
        End While
        Return GetRegionData(First, Entries.Count - 1)
    End Function

    ''' <summary>
    ''' Replaces this store's entries with those of an XML log written by SaveAsXml.
    ''' </summary>
    ''' <exception cref="InvalidDataException">The file is not such a log.</exception>
    Friend Sub LoadFromXml(ByVal FileName As String)
        Dim Doc As New XmlDocument
        Doc.Load(FileName)
        Dim Root As XmlElement = Doc.DocumentElement
        If Root.Name <> "DataStore" OrElse Root.GetAttribute("Version") <> XmlVersion Then
            Throw New InvalidDataException("Not a DataStore XML file: " & FileName)
        End If
        Dim Loaded As New List(Of DataEntry)
        For Each Node As XmlElement In Root.GetElementsByTagName("Entry")
            Dim Entry As New DataEntry
            Entry.DateTime = XmlConvert.ToDateTime(Node.GetAttribute("DateTime"), XmlDateTimeSerializationMode.RoundtripKind)
            Entry.Value = XmlConvert.ToDouble(Node.GetAttribute("Value"))
            Entry.Range = Node.GetAttribute("Range")
            Entry.Unit = Node.GetAttribute("Unit")
            Entry.UnitValue = XmlConvert.ToDouble(Node.GetAttribute("UnitValue"))
            Loaded.Add(Entry)
        Next
        ' The store is changed only once the whole file was read.
        Clear()
        For Each Entry As DataEntry In Loaded
            AddEntry(Entry)
        Next
    End Sub

    ''' <summary>
    ''' Writes every entry with all its fields (exact doubles, INF for an overload, dates with
    ''' their kind), so LoadFromXml reads the log back whole.
    ''' </summary>
    Friend Sub SaveAsXml(ByVal FileName As String)
        ' Auto save writes to the Desktop folder, which a Linux account may not have yet.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FileName)))
        Dim Settings As New XmlWriterSettings
        Settings.Indent = True
        Settings.Encoding = New UTF8Encoding(False)
        Using Writer As XmlWriter = XmlWriter.Create(FileName, Settings)
            Writer.WriteStartDocument()
            Writer.WriteStartElement("DataStore")
            Writer.WriteAttributeString("Version", XmlVersion)
            For Each Entry As DataEntry In Entries
                Writer.WriteStartElement("Entry")
                Writer.WriteAttributeString("DateTime", XmlConvert.ToString(Entry.DateTime, XmlDateTimeSerializationMode.RoundtripKind))
                Writer.WriteAttributeString("Value", XmlConvert.ToString(Entry.Value))
                Writer.WriteAttributeString("Range", Entry.Range)
                Writer.WriteAttributeString("Unit", Entry.Unit)
                Writer.WriteAttributeString("UnitValue", XmlConvert.ToString(Entry.UnitValue))
                Writer.WriteEndElement()
            Next
            Writer.WriteEndElement()
            Writer.WriteEndDocument()
        End Using
    End Sub

    ''' <summary>
    ''' Exports one row per reading, comma separated with a header row, in the invariant culture
    ''' (an overload is "Infinity"). UTF-8 with a byte order mark, so spreadsheets read "µ" and "°".
    ''' </summary>
    Friend Sub SaveAsCsv(ByVal FileName As String)
        Using Writer As New StreamWriter(FileName, False, New UTF8Encoding(True))
            Writer.WriteLine("DateTime,Value,Range,Unit,UnitValue")
            For Each Entry As DataEntry In Entries
                Writer.WriteLine(String.Join(",", FileDate(Entry.DateTime), Entry.Value.ToString("R", App.ICul), Entry.Range, Entry.Unit, Entry.UnitValue.ToString("R", App.ICul)))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Exports one line per reading for reading by eye: the time, a tab and the shown value with
    ''' its range and unit ("OL" for an overload), in the invariant culture.
    ''' </summary>
    Friend Sub SaveAsTxt(ByVal FileName As String)
        Using Writer As New StreamWriter(FileName, False, New UTF8Encoding(True))
            For Each Entry As DataEntry In Entries
                Writer.WriteLine(FileDate(Entry.DateTime) & ControlChars.Tab & FormatValue(Entry.Value, Entry.Range, Entry.Unit, App.ICul))
            Next
        End Using
    End Sub

    Private Shared Function FileDate(ByVal Value As Date) As String
        Return Value.ToString("yyyy-MM-dd HH:mm:ss.fff", App.ICul)
    End Function

    ''' <summary>
    ''' The shown value with range and unit for display, e.g. "12.345 mV"; "OL" for an overload.
    ''' </summary>
    Friend Shared Function ValueToString(ByVal Value As Double, ByVal Range As String, ByVal Unit As String) As String
        Return FormatValue(Value, Range, Unit, App.SCul)
    End Function

    Private Shared Function FormatValue(ByVal Value As Double, ByVal Range As String, ByVal Unit As String, ByVal Culture As CultureInfo) As String
        If Double.IsInfinity(Value) Then Return "OL"
        Return Value.ToString(Culture) & " " & Range & Unit
    End Function

    ''' <summary>
    ''' A value in the base unit for display: scaled to the SI prefix that leaves 1 to 999 before
    ''' the point, then rounded to 10^Digits and shown with that many decimals.
    ''' UnitValueToString(0.012345, "V", -3) gives "12.345 mV". NaN (an empty store) gives "-.---",
    ''' an infinite value "OL".
    ''' </summary>
    Friend Shared Function UnitValueToString(ByVal UnitValue As Double, ByVal Unit As String, ByVal Digits As Integer) As String
        If Double.IsNaN(UnitValue) Then Return "-.---"
        If Double.IsInfinity(UnitValue) Then Return "OL"
        Dim Scaled As Double, Prefix As Integer
        ScaleAndRound(UnitValue, Digits, Scaled, Prefix)
        Return Scaled.ToString("F" & Math.Max(0, -Digits).ToString(App.ICul), App.SCul) & " " & Prefixes(Prefix) & Unit
    End Function

    ''' <summary>
    ''' Rounds like UnitValueToString (to 10^Digits after scaling to the SI prefix) and answers the
    ''' result in the base unit: RoundUnitValue(0.0123456, -3) gives 0.012346. NaN and infinite
    ''' values stay as they are.
    ''' </summary>
    Friend Shared Function RoundUnitValue(ByVal Value As Double, ByVal Digits As Integer) As Double
        If Double.IsNaN(Value) OrElse Double.IsInfinity(Value) Then Return Value
        Dim Scaled As Double, Prefix As Integer
        ScaleAndRound(Value, Digits, Scaled, Prefix)
        Dim Power As Integer = PrefixPowers(Prefix)
        ' Dividing by an exact power of ten keeps results like 0.012345 free of extra digits.
        If Power < 0 Then Return Scaled / Math.Pow(10, -Power)
        Return Scaled * Math.Pow(10, Power)
    End Function

    ''' <summary>
    ''' Scales Value to the prefix that leaves 1 to 999 before the point (none for 0) and rounds it
    ''' to 10^Digits. A value that rounds up to 1000 moves on to the next prefix.
    ''' </summary>
    Private Shared Sub ScaleAndRound(ByVal Value As Double, ByVal Digits As Integer, ByRef Scaled As Double, ByRef Prefix As Integer)
        Prefix = Array.IndexOf(Prefixes, "")
        If Value <> 0 Then
            While Prefix > 0 AndAlso Math.Abs(Value) < Math.Pow(10, PrefixPowers(Prefix))
                Prefix -= 1
            End While
            While Prefix < Prefixes.Length - 1 AndAlso Math.Abs(Value) >= Math.Pow(10, PrefixPowers(Prefix + 1))
                Prefix += 1
            End While
        End If
        Do
            Scaled = RoundTo(ScaleTo(Value, PrefixPowers(Prefix)), Digits)
            If Math.Abs(Scaled) < 1000 OrElse Prefix = Prefixes.Length - 1 Then Exit Do
            Prefix += 1
        Loop
    End Sub

    Private Shared Function ScaleTo(ByVal Value As Double, ByVal Power As Integer) As Double
        If Power < 0 Then Return Value * Math.Pow(10, -Power)
        Return Value / Math.Pow(10, Power)
    End Function

    Private Shared Function RoundTo(ByVal Value As Double, ByVal Digits As Integer) As Double
        If Digits <= 0 Then Return Math.Round(Value, Math.Min(-Digits, 15), MidpointRounding.AwayFromZero)
        Dim Step10 As Double = Math.Pow(10, Digits)
        Return Math.Round(Value / Step10, MidpointRounding.AwayFromZero) * Step10
    End Function

End Class
End Namespace
