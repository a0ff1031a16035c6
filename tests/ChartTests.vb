Imports System.Reflection
Imports TelviZa
Imports TelviZa.UI

''' <summary>
''' The chart beside the log, as MainForm holds it: legend, Y mapping, the drawing on screen and in
''' saved images, the Show menu and the detail view.
''' MainForm declares Chart and lvLog WithEvents, so their fields are _Chart and _lvLog.
''' </summary>
Public Class ChartTests

    ''' <summary>
    ''' Reflection needs both flags to reach ChartControl's private instance fields and methods; the
    ''' save-dialog hook below reuses them for the dialog's own private fields.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    ''' <summary>
    ''' Looked up on each access, so every helper works on the chart the form holds at that moment.
    ''' </summary>
    Private Shared ReadOnly Property Chart() As ChartControl
        Get
            Return DirectCast(Ui.GetField("_Chart"), ChartControl)
        End Get
    End Property

    ''' <summary>
    ''' Reads a private chart field by name. A misspelt name makes GetField return Nothing and the
    ''' read throw; a wrong T makes the DirectCast throw InvalidCastException.
    ''' </summary>
    Private Shared Function Field(Of T)(ByVal Name As String) As T
        ' Taken once, outside the lambda, so the lambda reads from this one control.
        Dim C As ChartControl = Chart
        Return Ui.Run(Function() DirectCast(GetType(ChartControl).GetField(Name, Flags).GetValue(C), T))
    End Function

    ''' <summary>
    ''' Calls a private chart method by name with Args as its parameters, e.g. Nothing and
    ''' EventArgs.Empty for a Click handler's sender and e. An exception inside the method comes
    ''' back wrapped in TargetInvocationException.
    ''' </summary>
    Private Shared Sub Invoke(ByVal Name As String, ParamArray Args As Object())
        Dim C As ChartControl = Chart
        Ui.Run(Sub() GetType(ChartControl).GetMethod(Name, Flags).Invoke(C, Args))
    End Sub

    ''' <summary>
    ''' Puts the readings (volts, one a second) into App.Data and, if Log, the log, and redraws
    ''' the chart from scratch.
    ''' </summary>
    Private Shared Sub Load(ByVal Values As IEnumerable(Of Double), Optional ByVal Log As Boolean = True)
        Dim C As ChartControl = Chart
        ' A detail view left open by an earlier test is closed first, so the chart shows all the
        ' readings loaded here.
        If Field(Of Boolean)("IsInDetail") Then Invoke("ContextCloseDetail_Click", Nothing, EventArgs.Empty)
        Ui.Run(Sub()
                   App.Data.Clear()
                   ' Starting Values.Count seconds back puts the last reading one second before
                   ' now: 11 values run from now-11 s to now-1 s.
                   Dim Start As Date = Date.Now.AddSeconds(-Values.Count)
                   For Each V As Double In Values
                       App.Data.AddEntry(New Core.DataStore.DataEntry With {.DateTime = Start, .Value = V, .Range = "", .Unit = "V", .UnitValue = V})
                       Start = Start.AddSeconds(1)
                   Next
                   C.DataRange = TimeSpan.Zero
                   ' ForceRedraw makes the Update below rebuild legend and image; the first theory
                   ' checks it is cleared afterwards.
                   C.ForceRedraw = True
                   C.Update()
               End Sub)
        ' Tests that only look at the chart pass False and skip filling the log.
        If Log Then Ui.Call("ResetListview")
    End Sub

    Private Shared Function Near(ByVal C As Color, ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As Boolean
        ' Each channel may differ by up to 47, which absorbs antialiasing and JPEG loss: 180 is
        ' near 136, 184 is not.
        Return Math.Abs(C.R - R) < 48 AndAlso Math.Abs(C.G - G) < 48 AndAlso Math.Abs(C.B - B) < 48
    End Function

    ''' <summary>
    ''' The readings 0..10 V as the control shows them: its border, the legend's edge, and in the
    ''' middle column white above the blue line and the light fill below it.
    ''' </summary>
    Private Shared Sub AssertShowsRamp(ByVal Image As Bitmap)
        Dim Legend = Field(Of Rectangle)("LegendBounds"), Bounds = Field(Of Rectangle)("ChartBounds")
        ' The middle column of a 0..10 V ramp meets the line at about 5 V, so white lies above it
        ' and fill below it.
        Dim X As Integer = Bounds.X + Bounds.Width \ 2
        ' The image must be the whole control, border and legend included, not only the chart
        ' area.
        Assert.Equal(Ui.Run(Function() Chart.Size), Image.Size)
        Assert.True(Near(Image.GetPixel(0, 0), 136, 136, 136), "border")
        ' Legend.Right - 1 is the legend's last column, 20 points below the chart's top.
        Assert.True(Near(Image.GetPixel(Legend.Right - 1, Bounds.Y + 20), 136, 136, 136), "legend")
        Assert.True(Near(Image.GetPixel(X, Bounds.Y + 10), 255, 255, 255), "above")
        ' The line may sit at any height in the column, so the whole column is searched for blue.
        Assert.True(Enumerable.Range(Bounds.Y, Bounds.Height).Any(Function(y) Near(Image.GetPixel(X, y), 0, 0, 255)), "line")
        Assert.True(Near(Image.GetPixel(X, Bounds.Bottom - 3), 204, 204, 255), "fill")
    End Sub

    <Theory>
    <InlineData("plain")>
    <InlineData("flat")>
    <InlineData("infinity")>
    <InlineData("flat infinity")>
    Public Sub LegendAndYMappingFollowTheRange(ByVal Kind As String)
        ' Eleven readings 0..10 V, one a second; "flat" makes all of them 5 V, a range of zero.
        Dim Values As Double() = Enumerable.Range(0, 11).Select(Function(i) CDbl(i)).ToArray()
        If Kind.StartsWith("flat") Then Values = Enumerable.Repeat(5.0R, 11).ToArray()
        ' Index 3 becomes an overload reading, leaving the finite readings 0..10 or 5.
        If Kind.EndsWith("infinity") Then Values(3) = Double.PositiveInfinity
        Load(Values)

        Dim Size As Size = Ui.Run(Function() Chart.Size)
        Dim ChartBounds = Field(Of Rectangle)("ChartBounds"), LegendBounds = Field(Of Rectangle)("LegendBounds")
        Dim LegendValues = Field(Of Double())("LegendValues"), LegendTexts = Field(Of String())("LegendTexts")
        Dim Positions = Field(Of Single())("LegendPositions"), TextSize = Field(Of Size)("LegendTextMaxDimension")

        ' Legend at the left, chart to its right, both inside the 1 px border.
        Assert.Equal(New Rectangle(1, 1, LegendBounds.Width, Size.Height - 2), LegendBounds)
        Assert.Equal(New Rectangle(LegendBounds.Right, 1, Size.Width - 1 - LegendBounds.Right, Size.Height - 2), ChartBounds)
        ' The legend is wider than its widest label.
        Assert.True(TextSize.Width > 0 AndAlso LegendBounds.Width > TextSize.Width, "legend width")
        Assert.Equal(LegendValues.Length, LegendTexts.Length)
        Assert.Equal(LegendValues.Length, Positions.Length)
        Assert.All(LegendTexts, Sub(t) Assert.EndsWith("V", t))
        ' Labels run top to bottom from the highest value to the lowest.
        Assert.Equal(LegendValues.OrderByDescending(Function(v) v), LegendValues)

        Dim H As Integer = ChartBounds.Height
        Select Case Kind
            Case "flat"
                Assert.Equal({5.0R}, LegendValues)
                ' A zero range has one label, at mid-height; H \ 2 is integer division.
                Assert.Equal({CSng(H \ 2)}, Positions)
            Case "plain"
                Assert.Equal(10.0R, LegendValues.First())
                Assert.Equal(0.0R, LegendValues.Last())
                ' The range is mapped with 2 pixels kept free at top and bottom.
                Assert.Equal(2.0F, Positions.First(), 3)
                Assert.Equal(H - 2.0F, Positions.Last(), 3)
            Case "infinity"
                Assert.True(Double.IsPositiveInfinity(LegendValues(0)))
                Assert.StartsWith(ChrW(8734), LegendTexts(0))
                Assert.Equal(0.0R, LegendValues.Last())
                ' +Infinity is pinned at 1, and the finite range 0..10 is still mapped below it.
                Assert.Equal(1.0F, Positions(0))
                Assert.Equal(H - 2.0F, Positions.Last(), 3)
                ' The finite labels keep room below +Infinity.
                Assert.True(Positions(1) > Positions(0) + TextSize.Height \ 2, String.Join(" ", Positions))
            Case "flat infinity"
                ' The flat readings stay at mid-height, +Infinity at the top.
                Assert.Equal({Double.PositiveInfinity, 5.0R}, LegendValues)
                Assert.Equal({1.0F, CSng(H \ 2)}, Positions)
        End Select
        ' Strictly increasing positions keep the labels in value order down the legend.
        For i As Integer = 1 To Positions.Length - 1
            Assert.True(Positions(i) > Positions(i - 1), String.Join(" ", Positions))
        Next

        ' The line is drawn in the volt pen (blue): the highest reading at the top, the lowest at
        ' the bottom, a flat range across the middle.
        Dim PtWidth = Field(Of Double)("PtWidth")
        ' Eleven readings leave 10 gaps across Width - 1 pixels: a width of 301 gives 30 per
        ' reading.
        Assert.Equal((ChartBounds.Width - 1) / 10.0R, PtWidth, 6)
        ' Top is the first index holding the maximum: 10 at index 10 for "plain", +Infinity at
        ' index 3, and index 0 when all are 5.
        Dim Top As Integer = Array.IndexOf(Values, Values.Max())
        ' A clone is checked, so drawing by the control afterwards can't change the pixels under
        ' test.
        Dim Image As Bitmap = Ui.Run(Function() CType(Field(Of Bitmap)("ChartImage").Clone(), Bitmap))
        Assert.Equal(ChartBounds.Size, Image.Size)
        ' Looks two rows above and below y, inside the image, for a pixel with blue above 200 and
        ' red below 80.
        Dim IsBlue = Function(x As Integer, y As Integer) Enumerable.Range(y - 2, 5).Any(
            Function(yy) yy >= 0 AndAlso yy < H AndAlso Image.GetPixel(x, yy).B > 200 AndAlso Image.GetPixel(x, yy).R < 80)
        ' Two columns in from the ends, where the line's ends are only partly covered.
        Assert.True(IsBlue(Math.Min(Math.Max(CInt(Top * PtWidth), 2), Image.Width - 3), If(Kind = "flat", H \ 2, 1)), "top")
        ' Flat readings have no line at the bottom to find.
        If Not Kind.StartsWith("flat") Then Assert.True(IsBlue(2, H - 3), "bottom")
        ' The next Update keeps the legend.
        Assert.False(Field(Of Boolean)("ForceRedraw"))
        ' The size the chart was last drawn at matches the control, so no resize redraw is
        ' pending.
        Assert.Equal(Size, Field(Of Size)("LastSize"))
    End Sub

    <Theory>
    <InlineData(1, "Png")>
    <InlineData(2, "Bmp")>
    <InlineData(3, "Jpeg")>
    Public Sub ShowsOnScreenAndSavesItsImage(ByVal FilterIndex As Integer, ByVal Format As String)
        ' Only the chart is checked, so the log is left unfilled.
        Load(Enumerable.Range(0, 11).Select(Function(i) CDbl(i)), False)
        Dim C As ChartControl = Chart
        Ui.Settle()
        ' The control is repainted and copied from the screen, so the check covers what is
        ' actually shown.
        AssertShowsRamp(Ui.Run(Function()
                                   C.Refresh()
                                   Dim R As Rectangle = C.RectangleToScreen(C.ClientRectangle)
                                   Dim B As New Bitmap(R.Width, R.Height)
                                   Using g As Graphics = Graphics.FromImage(B)
                                       g.CopyFromScreen(R.Location, Point.Empty, R.Size)
                                   End Using
                                   Return B
                               End Function))

        ' Mono's save dialog is a form whose "owner" is the SaveFileDialog: pick the type and name.
        Dim File As String = IO.Path.Combine(IO.Path.GetTempPath(), "chart-" & Guid.NewGuid().ToString("N") & "." & Format.ToLowerInvariant())
        ' Other windows return False; FilterIndex counts from 1, the combo box from 0.
        Ui.OnWindow = Function(f)
                          Dim Dialog = TryCast(f.GetType.GetField("owner", Flags)?.GetValue(f), FileDialog)
                          If Dialog Is Nothing Then Return False
                          Dim Part = Function(Name As String) GetType(FileDialog).GetField(Name, Flags).GetValue(Dialog)
                          DirectCast(Part("fileTypeComboBox"), ComboBox).SelectedIndex = FilterIndex - 1
                          DirectCast(Part("fileNameComboBox"), ComboBox).Text = File
                          DirectCast(Part("openSaveButton"), Button).PerformClick()
                          Return True
                      End Function
        ' The hook is cleared in Finally, so a failed save leaves no handler for later tests.
        Try
            Invoke("ContextSaveImage_Click", Nothing, EventArgs.Empty)
        Finally
            Ui.OnWindow = Nothing
        End Try
        Using Saved As New Bitmap(File)
            ' The format named by the filter must match the file's real format, e.g. "Jpeg"
            ' against ImageFormat.Jpeg, not just its extension.
            Assert.Equal(GetType(Imaging.ImageFormat).GetProperty(Format).GetValue(Nothing), Saved.RawFormat)
            AssertShowsRamp(Saved)
        End Using
        IO.File.Delete(File)
    End Sub

    <Theory>
    <InlineData("ContextShowLastMin_Click", 61)>
    <InlineData("ContextShowLast10Min_Click", 601)>
    <InlineData("ContextShowLast30Min_Click", 1801)>
    <InlineData("ContextShowAll_Click", 2400)>
    Public Sub TheShowMenuPicksTheLastReadings(ByVal Handler As String, ByVal Count As Integer)
        ' 2400 readings one second apart span 40 minutes, so each Show choice except All cuts
        ' them.
        Load(Enumerable.Range(0, 2400).Select(Function(i) Math.Sin(i / 100.0R)), False)
        ' Showing the last minute first makes every case, ShowAll included, switch away from
        ' another setting.
        Invoke("ContextShowLastMin_Click", Nothing, EventArgs.Empty)
        Invoke(Handler, Nothing, EventArgs.Empty)
        ' Both ends of the window count: the last minute holds 61 readings, the last 30 minutes
        ' 1801.
        Assert.Equal(Count, Ui.Run(Function() Field(Of Core.DataStore)("ChartData").Count))
        ' Point spacing follows the new count: Width - 1 pixels over Count - 1 gaps.
        Assert.Equal((Field(Of Rectangle)("ChartBounds").Width - 1) / (Count - 1), Field(Of Double)("PtWidth"), 6)
    End Sub

    <Fact>
    Public Sub DraggingOpensTheDetailViewSelectsItsRowsAndCloseReturns()
        ' 101 readings, indices 0..100, so row i of the log is reading i.
        Load(Enumerable.Range(0, 101).Select(Function(i) Math.Sin(i / 10.0R)))
        Dim C As ChartControl = Chart
        Dim Events As New List(Of Integer())
        Dim Handler As EventHandler(Of DetailsViewChangedEventArgs) = Sub(s, e) Events.Add({e.StartIndex, e.EndIndex})
        Ui.Run(Sub() AddHandler C.DetailsViewChanged, Handler)
        Try
            Dim Drag = Sub(FromIndex As Integer, ToIndex As Integer)
                           Dim Bounds = Field(Of Rectangle)("ChartBounds"), PtWidth = Field(Of Double)("PtWidth")
                           ' Maps a reading index to its pixel column, the inverse of how the line
                           ' is drawn.
                           Dim X = Function(i As Integer) CInt(Bounds.Left + i * PtWidth)
                           ' Dragged right to left: the event still gives the lower index first.
                           Invoke("OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, X(ToIndex), 20, 0))
                           Invoke("OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, X(FromIndex), 20, 0))
                       End Sub
            Dim Log As ListView = DirectCast(Ui.GetField("_lvLog"), ListView)
            Dim Selected = Function() Ui.Run(Function() Log.SelectedIndices.Cast(Of Integer).ToArray())
            Dim InView = Function(i As Integer) Ui.Run(Function() Log.ClientRectangle.IntersectsWith(Log.Items(i).Bounds))

            ' Pressed and released left of the chart, in the legend: no drag, no zoom.
            Dim Left As Integer = Field(Of Rectangle)("ChartBounds").Left
            ' Both press and release fall in the legend, left of the chart area.
            Invoke("OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Left - 10, 20, 0))
            Invoke("OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, Left - 5, 20, 0))
            Assert.Empty(Events)
            Drag(20, 40)
            Assert.Equal({20, 40}, Events.Last())
            ' Both ends are included: 20..40 is 21 rows.
            Assert.Equal(Enumerable.Range(20, 21), Selected())
            Assert.True(InView(40))
            Assert.Equal(21, Ui.Run(Function() Field(Of Core.DataStore)("ChartData").Count))
            ' A zoom inside the zoom reports rows of the whole log.
            Drag(5, 10)
            ' Indices 5..10 of the zoom, which starts at row 20, are rows 25..30 of the whole log.
            Assert.Equal({25, 30}, Events.Last())
            Assert.Equal(Enumerable.Range(25, 6), Selected())

            Invoke("ContextCloseDetail_Click", Nothing, EventArgs.Empty)
            ' Closing reports -1, -1 and clears the selection.
            Assert.Equal({-1, -1}, Events.Last())
            Assert.Empty(Selected())
            ' After closing, the log scrolls so its last row is visible.
            Assert.True(InView(100))
            Assert.False(Field(Of Boolean)("IsInDetail"))
            Assert.Equal(101, Ui.Run(Function() Field(Of Core.DataStore)("ChartData").Count))
        Finally
            ' Removed in Finally, so later tests don't add to this list.
            Ui.Run(Sub() RemoveHandler C.DetailsViewChanged, Handler)
        End Try
    End Sub

End Class
