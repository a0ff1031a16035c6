Imports System.Reflection
Imports TelviZa
Imports TelviZa.UI

''' <summary>
''' The chart beside the log, as MainForm holds it: legend, Y mapping, drawing and the detail view.
''' </summary>
Public Class ChartTests

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Private Shared ReadOnly Property Chart() As ChartControl
        Get
            Return DirectCast(Ui.GetField("Chart"), ChartControl)
        End Get
    End Property

    Private Shared Function Field(Of T)(ByVal Name As String) As T
        Dim C As ChartControl = Chart
        Return Ui.Run(Function() DirectCast(GetType(ChartControl).GetField(Name, Flags).GetValue(C), T))
    End Function

    Private Shared Sub Invoke(ByVal Name As String, ParamArray Args As Object())
        Dim C As ChartControl = Chart
        Ui.Run(Sub() GetType(ChartControl).GetMethod(Name, Flags).Invoke(C, Args))
    End Sub

    ''' <summary>
    ''' Puts the readings (volts) into App.Data and the log, and redraws the chart from scratch.
    ''' </summary>
    Private Shared Sub Load(ByVal Values As IEnumerable(Of Double))
        Dim C As ChartControl = Chart
        If Field(Of Boolean)("IsInDetail") Then Invoke("ContextCloseDetail_Click", Nothing, EventArgs.Empty)
        Ui.Run(Sub()
                   App.Data.Clear()
                   Dim Start As Date = Date.Now.AddSeconds(-Values.Count)
                   For Each V As Double In Values
                       App.Data.AddEntry(New Core.DataStore.DataEntry With {.DateTime = Start, .Value = V, .Range = "", .Unit = "V", .UnitValue = V})
                       Start = Start.AddSeconds(1)
                   Next
                   C.DataRange = TimeSpan.Zero
                   C.ForceRedraw = True
                   C.Update()
               End Sub)
        Ui.Call("ResetListview")
    End Sub

    <Theory>
    <InlineData("plain")>
    <InlineData("flat")>
    <InlineData("infinity")>
    Public Sub LegendAndYMappingFollowTheRange(ByVal Kind As String)
        Dim Values As Double() = Enumerable.Range(0, 11).Select(Function(i) CDbl(i)).ToArray()
        If Kind = "flat" Then Values = Enumerable.Repeat(5.0R, 11).ToArray()
        If Kind = "infinity" Then Values(3) = Double.PositiveInfinity
        Load(Values)

        Dim Size As Size = Ui.Run(Function() Chart.Size)
        Dim ChartBounds = Field(Of Rectangle)("ChartBounds"), LegendBounds = Field(Of Rectangle)("LegendBounds")
        Dim LegendValues = Field(Of Double())("LegendValues"), LegendTexts = Field(Of String())("LegendTexts")
        Dim Positions = Field(Of Single())("LegendPositions"), TextSize = Field(Of Size)("LegendTextMaxDimension")

        ' Legend at the left, chart to its right, both inside the 1 px border.
        Assert.Equal(New Rectangle(1, 1, LegendBounds.Width, Size.Height - 2), LegendBounds)
        Assert.Equal(New Rectangle(LegendBounds.Right, 1, Size.Width - 1 - LegendBounds.Right, Size.Height - 2), ChartBounds)
        Assert.True(TextSize.Width > 0 AndAlso LegendBounds.Width > TextSize.Width)
        Assert.Equal(LegendValues.Length, LegendTexts.Length)
        Assert.Equal(LegendValues.Length, Positions.Length)
        Assert.All(LegendTexts, Sub(t) Assert.EndsWith("V", t))
        Assert.Equal(LegendValues.OrderByDescending(Function(v) v), LegendValues)

        Dim H As Integer = ChartBounds.Height
        Select Case Kind
            Case "flat"
                Assert.Equal({5.0R}, LegendValues)
                Assert.Equal({CSng(H \ 2)}, Positions)
            Case "plain"
                Assert.Equal(10.0R, LegendValues.First())
                Assert.Equal(0.0R, LegendValues.Last())
                Assert.Equal(2.0F, Positions.First(), 3)
                Assert.Equal(H - 2.0F, Positions.Last(), 3)
            Case "infinity"
                Assert.True(Double.IsPositiveInfinity(LegendValues(0)))
                Assert.StartsWith(ChrW(8734), LegendTexts(0))
                Assert.Equal(0.0R, LegendValues.Last())
                Assert.Equal(1.0F, Positions(0))
                Assert.Equal(H - 2.0F, Positions.Last(), 3)
                ' The finite labels keep room below +Infinity.
                Assert.True(Positions(1) > Positions(0) + TextSize.Height \ 2, String.Join(" ", Positions))
        End Select
        For i As Integer = 1 To Positions.Length - 1
            Assert.True(Positions(i) > Positions(i - 1), String.Join(" ", Positions))
        Next

        ' The line is drawn in the volt pen (blue): the highest reading at the top, the lowest at
        ' the bottom, a flat range across the middle.
        Dim PtWidth = Field(Of Double)("PtWidth")
        Assert.Equal((ChartBounds.Width - 1) / 10.0R, PtWidth, 6)
        Dim Top As Integer = Array.IndexOf(Values, Values.Max())
        Dim Image As Bitmap = Ui.Run(Function() CType(Field(Of Bitmap)("ChartImage").Clone(), Bitmap))
        Assert.Equal(ChartBounds.Size, Image.Size)
        Dim IsBlue = Function(x As Integer, y As Integer) Enumerable.Range(y - 2, 5).Any(
            Function(yy) yy >= 0 AndAlso yy < H AndAlso Image.GetPixel(x, yy).B > 200 AndAlso Image.GetPixel(x, yy).R < 80)
        Assert.True(IsBlue(CInt(Top * PtWidth), If(Kind = "flat", H \ 2, 1)))
        If Kind <> "flat" Then Assert.True(IsBlue(1, H - 3))
        ' The next Update keeps the legend.
        Assert.False(Field(Of Boolean)("ForceRedraw"))
        Assert.Equal(Size, Field(Of Size)("LastSize"))
    End Sub

    <Fact>
    Public Sub DraggingOpensTheDetailViewSelectsItsRowsAndCloseReturns()
        Load(Enumerable.Range(0, 101).Select(Function(i) Math.Sin(i / 10.0R)))
        Dim C As ChartControl = Chart
        Dim Events As New List(Of Integer())
        Dim Handler As EventHandler(Of DetailsViewChangedEventArgs) = Sub(s, e) Events.Add({e.StartIndex, e.EndIndex})
        Ui.Run(Sub() AddHandler C.DetailsViewChanged, Handler)
        Try
            Dim Drag = Sub(FromIndex As Integer, ToIndex As Integer)
                           Dim Bounds = Field(Of Rectangle)("ChartBounds"), PtWidth = Field(Of Double)("PtWidth")
                           Dim X = Function(i As Integer) CInt(Bounds.Left + i * PtWidth)
                           ' Dragged right to left: the event still gives the lower index first.
                           Invoke("OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, X(ToIndex), 20, 0))
                           Invoke("OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, X(FromIndex), 20, 0))
                       End Sub
            Dim Selected = Function() Ui.Run(Function() DirectCast(Ui.GetField("lvLog"), ListView).SelectedIndices.Cast(Of Integer).ToArray())

            Drag(20, 40)
            Assert.Equal({20, 40}, Events.Last())
            Assert.Equal(Enumerable.Range(20, 21), Selected())
            Assert.Equal(21, Ui.Run(Function() Field(Of Core.DataStore)("ChartData").Count))
            ' A zoom inside the zoom reports rows of the whole log.
            Drag(5, 10)
            Assert.Equal({25, 30}, Events.Last())
            Assert.Equal(Enumerable.Range(25, 6), Selected())

            Invoke("ContextCloseDetail_Click", Nothing, EventArgs.Empty)
            Assert.Equal({-1, -1}, Events.Last())
            Assert.Empty(Selected())
            Assert.False(Field(Of Boolean)("IsInDetail"))
            Assert.Equal(101, Ui.Run(Function() Field(Of Core.DataStore)("ChartData").Count))
        Finally
            Ui.Run(Sub() RemoveHandler C.DetailsViewChanged, Handler)
        End Try
    End Sub

End Class
