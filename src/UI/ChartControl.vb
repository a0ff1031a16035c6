' Draws a time series in a control. Update picks the data (everything, the last DataRange, or a
' zoomed region) and builds cached bitmaps for the background, legend and chart. OnPaint copies
' those bitmaps under their locks and then draws the selection, the detail badge and the mouse
' tooltip on top. The legend scale is kept in MinToUse, MaxToUse and MaxNumToUse and reused until
' the data leaves that range, the size changes or ForceRedraw is set. The context menu is built in
' the constructor, and ContextOpen with ContextPopups blocks mouse selection around its use.
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace UI
''' <summary>
''' Displays some data in a certain time frame
''' </summary>
''' <remarks></remarks>
<ComVisible(False)> _
Friend Partial NotInheritable Class ChartControl
    Inherits Control

#Region "Fields & Helper Functions"

    Private Const LineWidth As Single = 2
    Private Const GridWidth As Single = 1

    Private Shared ReadOnly ZeroColor As Color = Color.Gray
    Private Shared ReadOnly VoltColor As Color = Color.Blue
    Private Shared ReadOnly AmpereColor As Color = Color.Red
    Private Shared ReadOnly OtherColor As Color = Color.Green
    Private Shared ReadOnly MouseLineColor As Color = Color.Gray
    Private Shared ReadOnly GridLineColor As Color = Color.LightGray

    Private Shared ReadOnly ZeroPen As New Pen(ZeroColor, GridWidth)
    Private Shared ReadOnly VoltPen As New Pen(VoltColor, LineWidth)
    Private Shared ReadOnly AmperePen As New Pen(AmpereColor, LineWidth)
    Private Shared ReadOnly OtherPen As New Pen(OtherColor, LineWidth)
    ''' <summary>
    ''' A dotted pen for the crosshair that DrawTooltip draws through the sample under the mouse.
    ''' </summary>
    Private Shared ReadOnly MouseLinePen As New Pen(MouseLineColor, GridWidth) With {.DashStyle = DashStyle.Dot}
    Private Shared ReadOnly GridLinePen As New Pen(GridLineColor, GridWidth)

    ''' <summary>
    ''' Tints are computed once, when the type is first used, from each pen's color. They become the
    ''' top and bottom colors of FillBrush's gradient.
    ''' </summary>
    Private Shared ReadOnly VoltColorMax As Color = LightColorMax(VoltPen.Color)
    Private Shared ReadOnly VoltColorMin As Color = LightColorMin(VoltPen.Color)
    Private Shared ReadOnly AmpereColorMax As Color = LightColorMax(AmperePen.Color)
    Private Shared ReadOnly AmpereColorMin As Color = LightColorMin(AmperePen.Color)
    Private Shared ReadOnly OtherColorMax As Color = LightColorMax(OtherPen.Color)
    Private Shared ReadOnly OtherColorMin As Color = LightColorMin(OtherPen.Color)

    ''' <summary>
    ''' Mixes each channel with a large constant, so results always fall between 204 and 255. For
    ''' blue (0, 0, 255) it gives (204, 204, 255).
    ''' </summary>
    Private Shared Function LightColorMin(ByVal Color As Color) As Color
        Dim A As Integer = Color.A
        Dim R As Integer = (Color.R + 1024) \ 5
        Dim G As Integer = (Color.G + 1024) \ 5
        Dim B As Integer = (Color.B + 1024) \ 5
        Return Color.FromArgb(A, R, G, B)
    End Function

    ''' <summary>
    ''' The mix is weaker than in LightColorMin, so results fall between 170 and 255. For blue it
    ''' gives (170, 170, 255), which is darker than the Min tint.
    ''' </summary>
    Private Shared Function LightColorMax(ByVal Color As Color) As Color
        Dim A As Integer = Color.A
        Dim R As Integer = (Color.R + 512) \ 3
        Dim G As Integer = (Color.G + 512) \ 3
        Dim B As Integer = (Color.B + 512) \ 3
        Return Color.FromArgb(A, R, G, B)
    End Function

#End Region

#Region "Fields & Functions"

    Private Shared ReadOnly MeasureBitmap As New Bitmap(1, 1, Imaging.PixelFormat.Format24bppRgb)
    Private Shared ReadOnly MeasureGraphics As Graphics = Graphics.FromImage(MeasureBitmap)

    Private Const HalfBorderWidth As Single = 0.5

    Private Const HalfBorderWidthInt As Integer = 0

    ''' <summary>
    ''' Picks the gradient from the unit of App.Data's first entry, not ChartData's, so App.Data
    ''' needs at least one item. The brush covers ChartBounds, so ChartBounds must already be set,
    ''' and it goes from the Max tint at the top to the Min tint at the bottom. The previous brush
    ''' is disposed first.
    ''' </summary>
    Private Sub SetupFillBrush()
        If App.Data Is Nothing Then Exit Sub
        If FillBrush IsNot Nothing Then FillBrush.Dispose()

        Dim Entry As Core.DataStore.DataEntry = App.Data.Items(0)
        Select Case Entry.Unit
            Case "V"
                FillBrush = New LinearGradientBrush(ChartBounds, VoltColorMax, VoltColorMin, LinearGradientMode.Vertical)
            Case "A"
                FillBrush = New LinearGradientBrush(ChartBounds, AmpereColorMax, AmpereColorMin, LinearGradientMode.Vertical)
            Case Else
                FillBrush = New LinearGradientBrush(ChartBounds, OtherColorMax, OtherColorMin, LinearGradientMode.Vertical)
        End Select
    End Sub

    ''' <summary>
    ''' Draws a full-width horizontal line at each legend label's y, in chart-image coordinates.
    ''' Positions of 0 and non-numeric positions are skipped.
    ''' </summary>
    Private Sub DrawGridLines(ByVal g As Graphics)
        For Each Pos As Single In LegendPositions
            If Pos <> 0 Then
                If Not App.IsNumeric(Pos) Then Continue For
                Try
                    g.DrawLine(GridLinePen, 0, Pos, ChartBounds.Width, Pos)
                Catch ex As Exception
                    Debugger.Break()
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps a value to a y pixel inside the chart image, with larger values nearer the top.
    ''' </summary>
    Private Function GetYPos(ByVal Value As Double) As Single
        ' A single legend entry or a flat range cannot be scaled, so it is drawn at mid-height;
        ' +Infinity beside other labels stays at the top even over a flat range.
        If LegendPositions.Length <= 1 Then Return ChartBounds.Height \ 2
        If Not App.IsNumeric(Value) Then Return 1
        If MinToUse = MaxNumToUse Then Return ChartBounds.Height \ 2

        Dim Pos As Single
        ' With ChartBounds.Height 202, ChartHeight is 200. For Min 0 and Max 10, the value 5 maps
        ' to 200 - 0.5 * 198 = 101, 10 maps to 2 and 0 maps to 200.
        Dim ChartHeight As Single = ChartBounds.Height - 2.0F
        ' When MaxToUse is infinite, the band above LegendPositions(1) holds the infinity label.
        ' Finite values are scaled up to MaxNumToUse in the rest of the chart. With offset 30 and
        ' height 202, ChartHeight becomes 170, and MaxNumToUse lands at 170 - 168 + 30 = 32.
        If App.IsNumeric(MaxToUse) Then
            Pos = ChartHeight - CSng((Value - MinToUse) / (MaxToUse - MinToUse) * (ChartHeight - 2))
        Else
            If Not App.IsNumeric(Value) Then Return 1
            Dim InfinityOffset As Single = LegendPositions(1)
            ChartHeight -= InfinityOffset
            Pos = ChartHeight - CSng((Value - MinToUse) / (MaxNumToUse - MinToUse) * (ChartHeight - 2)) + InfinityOffset
        End If
        Return Pos
    End Function

#End Region

#Region "Fields"

    Private FillBrush As LinearGradientBrush
    ''' <summary>
    ''' The horizontal pixels between neighbouring samples, set by Update. It stays 0 until the
    ''' chart has been laid out, and OnMouseUp checks that before dividing by it.
    ''' </summary>
    Private PtWidth As Double
    ''' <summary>
    ''' The chart area in client coordinates. Hit tests compare mouse positions against it, and
    ''' OnPaint draws ChartImage into it.
    ''' </summary>
    Private ChartBounds As Rectangle
    Private ChartImage As Bitmap
    ''' <summary>
    ''' The data currently drawn: all of App.Data, its last DataRange, or a region picked by
    ''' dragging.
    ''' </summary>
    Private ChartData As Core.DataStore

    ''' <summary>
    ''' Raised if detail view changes
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event DetailsViewChanged As EventHandler(Of DetailsViewChangedEventArgs)

    Private Shared ReadOnly DetailsFont As New Font(SystemFonts.DialogFont, FontStyle.Bold)
    Private Shared ReadOnly DetailsTextColor As Color = Color.Black
    ''' <summary>
    ''' Alpha 127 makes the selection highlight about half transparent.
    ''' </summary>
    Private Shared ReadOnly DetailsSelectionColor As Color = Color.FromArgb(127, SystemColors.Highlight)
    Private Shared ReadOnly DetailsBackBrush As New SolidBrush(Color.FromArgb(&HDDFFFFAA))
    Private Shared ReadOnly DetailsFormat As New StringFormat() With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Near}
    Private Shared ReadOnly DetailsTextBrush As New SolidBrush(DetailsTextColor)
    Private Shared ReadOnly DetailsSelectionBrush As New SolidBrush(DetailsSelectionColor)
    ''' <summary>
    ''' True only while a left drag that started inside the chart is in progress.
    ''' </summary>
    Private IsMouseDown As Boolean
    Private IsInDetail As Boolean
    Private MouseDownStart As Integer
    Private MouseDownEnd As Integer
    ''' <summary>
    ''' Set when the context menu opens, and cleared by Context_Collapsed one second after the menu
    ''' closes.
    ''' </summary>
    Private ContextOpen As Boolean
    ''' <summary>
    ''' How often the menu was opened; a delayed reset of ContextOpen checks it is still current.
    ''' </summary>
    Private ContextPopups As Integer

    Private Shared ReadOnly LegendFont As Font = SystemFonts.DialogFont
    Private Shared ReadOnly LegendFontBold As New Font(LegendFont, FontStyle.Bold)
    Private Shared ReadOnly LegendTextColor As Color = Color.Black
    Private Shared ReadOnly LegendTextBrush As New SolidBrush(LegendTextColor)
    Private Shared ReadOnly LegendAlign As New StringFormat() With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Center}
    Private LegendTextMaxDimension As Size
    Private LegendBounds As Rectangle
    Private LegendImage As Bitmap

    ''' <summary>
    ''' LegendValues, LegendTexts and LegendPositions are parallel arrays sorted by descending
    ''' value, so index 0 is the top label.
    ''' </summary>
    Private LegendValues() As Double
    Private LegendTexts() As String
    Private LegendPositions() As Single

    Private Shared ReadOnly InfoFont As New Font(SystemFonts.DialogFont, FontStyle.Bold)
    Private Shared ReadOnly InfoTextColor As Color = Color.Black
    Private Shared ReadOnly InfoBackColor As Color = Color.FromArgb(&HDDFFFFAA)
    Private Shared ReadOnly InfoTextBrush As New SolidBrush(InfoTextColor)
    Private Shared ReadOnly InfoBackBrush As New SolidBrush(InfoBackColor)
    Private WithEvents RefreshTimer As Windows.Forms.Timer
    Private ShowTooltips As Boolean = True

    Private Const BorderWidth As Single = 1
    ''' <summary>
    ''' Used both as the GDI+ text contrast in SetupTextQuality and as the pixel gap between the
    ''' cursor and the tooltip box.
    ''' </summary>
    Private Const TextContrast As Integer = 10 'pixels

    Private Shared ReadOnly BackgroundColor As Color = Color.White
    Private Shared ReadOnly BorderColor As Color = Color.FromArgb(&HFF888888)
    Private Shared ReadOnly BorderPen As New Pen(BorderColor, BorderWidth)

    ''' <summary>
    ''' Starts as Normal, the enum's first member, which matches the menu item checked in the
    ''' constructor.
    ''' </summary>
    Private Quality As QualityMode
    Private ControlBackground As Bitmap

    ''' <summary>
    ''' The range the current legend and scale were built for. DestroyContent sets these to
    ''' Double.MaxValue and Double.MinValue, so any later data fails LegendUpdateRequired's range
    ''' test.
    ''' </summary>
    Private MinToUse As Double     'We use those values to draw, because otherwise the chart would always move a little bit
    Private MaxToUse As Double
    ''' <summary>
    ''' The largest finite value, which scales the chart when MaxToUse is infinite.
    ''' </summary>
    Private MaxNumToUse As Double
    Private LastSize As Size

    ''' <summary>
    ''' Each lock guards one cached bitmap, so OnPaint never draws a bitmap while it is being
    ''' disposed and replaced.
    ''' </summary>
    Private BackLock As New Object
    Private LegendLock As New Object
    Private ChartLock As New Object

    ''' <summary>
    ''' Specifies the time frame to display. If set to zero, the whole dataset
    ''' will be displayed
    ''' </summary>
    ''' <remarks></remarks>
    Friend DataRange As TimeSpan = TimeSpan.Zero
    ''' <summary>
    ''' Forces a complete redraw
    ''' </summary>
    ''' <remarks></remarks>
    Friend ForceRedraw As Boolean
    ''' <summary>
    ''' Provides a reference to the main form
    ''' </summary>
    ''' <remarks></remarks>
    Friend Form As Form

#End Region

#Region "Initialize"

    ''' <summary>
    ''' Initializes the control
    ''' </summary>
    ''' <remarks>This control is kind of performance critical and must be painted by our own
    ''' because GDI+ itself is too slow, Therefor we will set up some specific styles, and
    ''' do paint the control on our own (repaint do only copy the bitmap already created)
    ''' </remarks>
    Friend Sub New()
        ' The control can only be created by code in its own assembly; any other caller gets
        ' InvalidProgramException.
        If Not Assembly.GetCallingAssembly Is Assembly.GetExecutingAssembly Then
            Throw New InvalidProgramException
        End If
        ' With user painting in WM_PAINT and double buffering, OnPaint does all the drawing.
        ' ResizeRedraw repaints the whole control when it is resized.
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.UserPaint, True)
        MyBase.Cursor = Cursors.Cross

        ' Menu captions come from App.L, and SetText can be called again to relabel the items.
        SetText()

        ContextCloseDetail.Visible = False
        ' Submenus are filled before the top-level menu is assembled.
        ContextShow.MenuItems.AddRange(New MenuItem() {ContextShowAll, ContextShowLastMin, ContextShowLast10Min, ContextShowLast30Min})
        ' A MenuItem whose text is "-" is shown as a separator line.
        ContextSeperator1.Text = "-"
        ContextQualityNormal.Checked = True
        ContextQuality.MenuItems.AddRange(New MenuItem() {ContextQualityHigh, ContextQualityNormal, ContextQualityLow})
        ContextSeperator2.Text = "-"
        ContextShowTooltips.Checked = ShowTooltips
        ContextSeperator3.Text = "-"

        Context.MenuItems.AddRange(New MenuItem() {ContextCloseDetail, ContextShow, ContextSeperator1, ContextQuality,
                                                   ContextSeperator2, ContextShowTooltips, ContextSeperator3,
                                                   ContextCopyImage, ContextSaveImage})
        MyBase.ContextMenu = Context
    End Sub

    Friend Sub SetText()
        ContextCloseDetail.Text = App.L("ChartControl.Context.CloseDetail")
        ContextShow.Text = App.L("ChartControl.Context.Show")
        ContextShowAll.Text = App.L("ChartControl.Context.ShowAll")
        ContextShowLastMin.Text = App.L("ChartControl.Context.LastMinute")
        ContextShowLast10Min.Text = App.L("ChartControl.Context.Last10minutes")
        ContextShowLast30Min.Text = App.L("ChartControl.Context.Last30minutes")
        ContextQuality.Text = App.L("ChartControl.Context.Quality")
        ContextQualityHigh.Text = App.L("ChartControl.Context.QualityHigh")
        ContextQualityNormal.Text = App.L("ChartControl.Context.QualityNormal")
        ContextQualityLow.Text = App.L("ChartControl.Context.QualityLow")
        ContextShowTooltips.Text = App.L("ChartControl.Context.ShowTooltips")
        ContextCopyImage.Text = App.L("ChartControl.Context.CopyImage")
        ContextSaveImage.Text = App.L("ChartControl.Context.SaveImage")
    End Sub

#End Region

#Region "Update Chart"

    ''' <summary>
    ''' A resize goes through Update, which recreates the background because LastSize no longer
    ''' matches Size.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
        MyBase.OnSizeChanged(e)
        Me.Update()
    End Sub

    ''' <summary>
    ''' Updates the chart
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shadows Sub Update()
        ' A zero size would mean zero-sized bitmaps, which GDI+ refuses to create.
        If Size = Size.Empty Then Exit Sub

        If ForceRedraw OrElse ControlBackground Is Nothing OrElse LastSize <> Size Then CreateBackground()

        ' With fewer than two samples, PtWidth would divide by zero. The cached legend and chart
        ' are dropped, so only the background is painted.
        If App.Data Is Nothing OrElse App.Data.Count <= 1 Then
            DestroyContent()
            Invalidate()
            Exit Sub
        End If

        ' In detail mode ChartData keeps the region that OnMouseUp chose.
        If Not IsInDetail Then ChartData = If(DataRange <> TimeSpan.Zero, App.Data.GetLastData(DataRange), App.Data)

        ' PrepareLegend runs first. CreateLegend then draws from LegendValues, LegendTexts,
        ' LegendPositions and LegendBounds.
        If LegendUpdateRequired() Then
            PrepareLegend()
            CreateLegend()
        End If

        ' The first and last samples sit on the chart's edge pixels. With Width 401 and 101
        ' samples, PtWidth is 400 / 100 = 4, so the last sample lands at x 400.
        PtWidth = (ChartBounds.Width - 1) / (ChartData.Count - 1)
        CreateChart()
        Invalidate()
    End Sub

#End Region

#Region "Paint Control"

    ''' <summary>
    ''' Do some drawing on the control
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        'First of all, we will copy every bitmap to the control
        ' Mono's libgdiplus clears everything outside the drawn image when DrawImage runs in
        ' SourceCopy, so there the opaque bitmaps are drawn in SourceOver.
        e.Graphics.CompositingMode = If(OS.Runtime = OS.Runtimes.DotNet, CompositingMode.SourceCopy, CompositingMode.SourceOver)
        ' Copies bitmap pixels without interpolation.
        e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor

        ' The layers are drawn in order: background, then chart, then legend, with later layers
        ' covering earlier ones. Each DrawImage waits on the lock used while that bitmap is
        ' rebuilt.
        If ControlBackground IsNot Nothing Then
            SyncLock BackLock
                e.Graphics.DrawImage(ControlBackground, 0, 0, Width, Height)
            End SyncLock
        End If
        If ChartImage IsNot Nothing Then
            SyncLock ChartLock
                e.Graphics.DrawImage(ChartImage, ChartBounds.X, ChartBounds.Y, ChartBounds.Width, ChartBounds.Height)
            End SyncLock
        End If
        If LegendImage IsNot Nothing Then
            SyncLock LegendLock
                e.Graphics.DrawImage(LegendImage, LegendBounds.X, LegendBounds.Y, LegendBounds.Width, LegendBounds.Height)
            End SyncLock
        End If

        'Now we will do some new drawing
        DrawSelection(e.Graphics)
        ' These overlays come after the cached bitmaps, so they appear on top.
        DrawDetailsText(e.Graphics)

        'If this Application is not embedded in ENV but executed by the runtime, we'll draw tooltips
        'only if our form is out active window
        If Form IsNot Nothing AndAlso
           OS.Runtime = OS.Runtimes.DotNet AndAlso
           Form.Handle = NativeMethods.GetActiveWindow AndAlso
           ShowTooltips Then DrawTooltip(e.Graphics)
    End Sub

#End Region

#Region "Context Menu"

#Region "Declarations"

    ''' <summary>
    ''' WithEvents items are wired to their handlers by the Handles clauses. The separators below
    ''' have no handlers, so they are declared without it.
    ''' </summary>
    Private WithEvents Context As New ContextMenu
    Private WithEvents ContextCloseDetail As New MenuItem
    Private WithEvents ContextShow As New MenuItem
    Private WithEvents ContextShowAll As New MenuItem
    Private WithEvents ContextShowLastMin As New MenuItem
    Private WithEvents ContextShowLast10Min As New MenuItem
    Private WithEvents ContextShowLast30Min As New MenuItem
    Private ContextSeperator1 As New MenuItem
    Private WithEvents ContextQuality As New MenuItem
    Private WithEvents ContextQualityLow As New MenuItem
    Private WithEvents ContextQualityNormal As New MenuItem
    Private WithEvents ContextQualityHigh As New MenuItem
    Private ContextSeperator2 As New MenuItem
    Private WithEvents ContextShowTooltips As New MenuItem
    Private ContextSeperator3 As New MenuItem
    Private WithEvents ContextCopyImage As New MenuItem
    Private WithEvents ContextSaveImage As New MenuItem

#End Region

#Region "Context Handlers"

    ''' <summary>
    ''' The popup count at the moment of collapse is passed along. Context_Collapsed clears
    ''' ContextOpen only if no later popup has changed the count.
    ''' </summary>
    Private Sub Context_Collapse(ByVal sender As Object, ByVal e As System.EventArgs) Handles Context.Collapse
        'We will set ContextOpen to false delayed, because otherwise the code would continue already when the
        '...collapse event is raised, but the user would click with the mouse only to close the contextmenu...
        'So we must only wait some milliseconds untill MouseDownUp / MouseMove Events are done
        ThreadPool.QueueUserWorkItem(AddressOf Context_Collapsed, ContextPopups)
    End Sub

    Private Sub Context_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Context.Popup
        ' For example, opening the menu sets the count to 1 and the collapse queues 1. If the menu
        ' reopens within the second, the count is 2, so the old work item leaves ContextOpen set.
        ContextOpen = True : ContextPopups += 1
    End Sub

    Private Sub Context_Collapsed(ByVal state As Object)
        ' This runs on a thread-pool thread. For one second after the menu closes, clicks on the
        ' chart are still ignored, unless the menu was opened again meanwhile.
        Threading.Thread.Sleep(1000)
        If CInt(state) = ContextPopups Then ContextOpen = False
    End Sub

#End Region

#End Region

#Region "Create Legend"

    ''' <summary>
    ''' Creates the legend
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateLegend()
        ' The lock is held for the whole rebuild, so OnPaint never sees a disposed or half-drawn
        ' legend.
        SyncLock LegendLock
            If LegendImage IsNot Nothing Then LegendImage.Dispose()
            LegendImage = New Bitmap(LegendBounds.Width, LegendBounds.Height, Imaging.PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(LegendImage)
                g.Clear(BackgroundColor)
                SetupTextQuality(g)
                For i As Integer = 0 To LegendValues.Length - 1
                    Dim rect As Rectangle = GetTextRect(i)
                    ' The label for the value zero is drawn in bold.
                    If LegendValues(i) = 0 Then
                        g.DrawString(LegendTexts(i), LegendFontBold, LegendTextBrush, rect, LegendAlign)
                    Else
                        g.DrawString(LegendTexts(i), LegendFont, LegendTextBrush, rect, LegendAlign)
                    End If
                Next
                ' A line on the legend's right edge separates it from the chart.
                g.DrawLine(BorderPen, LegendBounds.Width - 1, 0, LegendBounds.Width - 1, LegendBounds.Height)
            End Using
        End SyncLock
    End Sub

    Private Function LegendUpdateRequired() As Boolean
        ' Returns False only when nothing forces a redraw, a legend exists, the size is unchanged
        ' and App.Data still lies within the stored range. For a stored range of 0..10, a new
        ' maximum of 10.5 triggers a rebuild.
        If ForceRedraw = False AndAlso
           LegendImage IsNot Nothing AndAlso
           LastSize = Size AndAlso
           App.Data.Min >= MinToUse AndAlso
           App.Data.Max <= MaxToUse AndAlso
           App.Data.MaxNotInf <= MaxNumToUse Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Produces evenly spaced label values between ChartData's minimum and maximum, each rounded by
    ''' RoundUnitValue, without duplicates and sorted descending. As a side effect it stores the
    ''' scale range that GetYPos and LegendUpdateRequired read.
    ''' </summary>
    Private Function CalculateLegendValues() As Double()
        Dim LegendVal As List(Of Double)

        Dim MaxItemCount As Integer 'Number of Items we can put into the legend
        ' About one label per 30 scaled pixels. A height of 302 with MulY 1 gives 300 / 30 = 10.
        ' At least three, so both spacings below have a step.
        MaxItemCount = Math.Max(3, (Height - 2 * BorderWidth) / (30 * Helper.MulY))
        LegendVal = New List(Of Double)(MaxItemCount - 1)

        ' When both ends are finite, for example Min 0, Max 10 and 11 items, the step is 1 and the
        ' labels are 0 through 10.
        If App.IsNumeric(ChartData.Min) AndAlso App.IsNumeric(ChartData.Max) Then
            Dim DiffMinMax As Double = (ChartData.Max - ChartData.Min) / (MaxItemCount - 1)
            For i As Integer = 0 To MaxItemCount - 1
                Dim b As Double = ChartData.Min + DiffMinMax * i
                b = Core.DataStore.RoundUnitValue(b, -1)
                If LegendVal.Contains(b) = False Then LegendVal.Add(b)
            Next
        ElseIf App.IsNumeric(ChartData.Min) AndAlso Not App.IsNumeric(ChartData.Max) Then
            ' When the maximum is infinite, one slot is kept for +Infinity. With 10 items, Min 0
            ' and MaxNotInf 8, the step is 1, giving labels 0..8 followed by +Infinity.
            Dim DiffMinMax As Double = (ChartData.MaxNotInf - ChartData.Min) / (MaxItemCount - 2)
            For i As Integer = 0 To MaxItemCount - 2
                Dim b As Double = ChartData.Min + DiffMinMax * i
                b = Core.DataStore.RoundUnitValue(b, -1)
                If LegendVal.Contains(b) = False Then LegendVal.Add(b)
            Next
            LegendVal.Add(Double.PositiveInfinity)
        ElseIf Not App.IsNumeric(ChartData.Min) AndAlso Not App.IsNumeric(ChartData.Max) Then
            ' When both ends are infinite, only +Infinity is listed. A non-numeric minimum with a
            ' finite maximum adds no labels.
            LegendVal.Add(Double.PositiveInfinity)
        End If

        MinToUse = ChartData.Min
        MaxToUse = ChartData.Max
        MaxNumToUse = ChartData.MaxNotInf

        ' Sorting and then reversing puts +Infinity and the largest values first, which matches
        ' the top-down layout.
        LegendVal.Sort()
        LegendVal.Reverse()

        Return LegendVal.ToArray
    End Function

    ''' <summary>
    ''' A single label is centred vertically. Otherwise the first label is pinned to the top and the
    ''' last to the bottom, and the rest are centred on their LegendPositions. The zero label's box
    ''' is one pixel narrower, so its right-aligned bold text ends one pixel further left.
    ''' </summary>
    Private Function GetTextRect(ByVal Index As Integer) As Rectangle
        Dim Pos As Rectangle
        If LegendPositions.Length <= 1 Then
            Pos = New Rectangle(0, (LegendBounds.Height - LegendTextMaxDimension.Height) \ 2, _
                                If(LegendValues(Index) = 0, LegendBounds.Width - 4, LegendBounds.Width - 3), LegendTextMaxDimension.Height)
        Else
            If Index = 0 Then
                Pos = New Rectangle(0, LegendBounds.Top, _
                                    If(LegendValues(Index) = 0, LegendBounds.Width - 4, LegendBounds.Width - 3), LegendTextMaxDimension.Height)
            ElseIf Index = LegendTexts.Length - 1 Then
                Pos = New Rectangle(0, LegendBounds.Height - LegendTextMaxDimension.Height, _
                                    If(LegendValues(Index) = 0, LegendBounds.Width - 4, LegendBounds.Width - 3), LegendTextMaxDimension.Height)
            Else
                ' Centres the text box on the label's y by moving it up half the text height.
                Pos = New Rectangle(0, CInt(LegendPositions(Index)) - LegendTextMaxDimension.Height \ 2, _
                                    If(LegendValues(Index) = 0, LegendBounds.Width - 4, LegendBounds.Width - 3), LegendTextMaxDimension.Height)
            End If
        End If

        Return Pos
    End Function

#End Region

#Region "Tooltip"

    ''' <summary>
    ''' Each time the mouse enters, a timer starts that polls the cursor every 100 ms.
    ''' </summary>
    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        MyBase.OnMouseEnter(e)

        If ShowTooltips Then
            RefreshTimer = New Windows.Forms.Timer With {.Interval = 100}
            RefreshTimer.Start()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        MyBase.OnMouseLeave(e)
        If ShowTooltips Then
            ' Stops and releases the timer started in OnMouseEnter.
            RefreshTimer.Stop()
            RefreshTimer.Dispose()
        End If
    End Sub

    Private MousePos As Point
    Private Sub RefreshTimer_Tick(sender As Object, e As EventArgs) Handles RefreshTimer.Tick
        ' MousePosition is in screen coordinates. The control repaints only when the cursor has
        ' moved since the last tick.
        If MousePos <> MousePosition Then
            Invalidate()
            MousePos = MousePosition
        End If
    End Sub

    ''' <summary>
    ''' Draws a value label where the mouse is is
    ''' </summary>
    ''' <param name="g">Graphics Object to draw to</param>
    ''' <remarks></remarks>
    Private Sub DrawTooltip(ByVal g As Graphics)
        ' IsInCreateImage keeps the tooltip out of copied or saved images.
        If ChartData Is Nothing OrElse ChartData.Count <= 1 OrElse IsInCreateImage Then Return

        Dim p As Point = PointToClient(MousePosition)
        If ChartBounds.Contains(p.X, p.Y) = False Then Exit Sub

        ' Picks the nearest sample. With PtWidth 4 and the mouse 10 pixels into the chart, 10 / 4
        ' = 2.5 rounds to 2, because CInt rounds halves to even.
        Dim ArrayPos = CInt((p.X - ChartBounds.Left) / PtWidth)
        If ArrayPos < 0 OrElse ArrayPos >= ChartData.Count Then Exit Sub

        Dim item = ChartData(ArrayPos)

        Dim PointDistance As Single = CSng(PtWidth)
        ' The vertical line snaps to the sample's x, not to the mouse x.
        Dim xPos As Single = ChartBounds.Left + PointDistance * ArrayPos
        Dim yPos As Single = GetYPos(item.UnitValue)
        g.DrawLine(MouseLinePen, xPos, ChartBounds.Top, xPos, ChartBounds.Bottom)
        g.DrawLine(MouseLinePen, ChartBounds.Left, yPos, ChartBounds.Right, yPos)

        'Show the data for the clicked position, if the main view is displayed
        Dim Out As String
        ' A non-numeric value is shown as a fixed symbol followed by the unit, instead of a
        ' number.
        If App.IsNumeric(item.UnitValue) = False Then
            Out = item.DateTime.ToString(App.SCul) & ControlChars.NewLine & ChrW(8734) & " " & item.Unit
        Else
            ' The text shows Value, Range and Unit, while the y position comes from UnitValue.
            Out = item.DateTime.ToString(App.SCul) & ControlChars.NewLine & item.Value.ToString(App.SCul) & " " &
                  item.Range & item.Unit
        End If

        'Get the required size
        Dim Size As SizeF = g.MeasureString(Out, InfoFont)
        Dim TextRect = GetInfoRect(p, Size)

        ' SourceOver blends the back brush with the chart. The border is drawn after switching to
        ' SourceCopy.
        g.CompositingMode = CompositingMode.SourceOver
        g.FillRectangle(InfoBackBrush, TextRect)
        SetupTextQuality(g)
        g.DrawString(Out, InfoFont, InfoTextBrush, TextRect.X + 3, TextRect.Y + 3)
        g.CompositingMode = CompositingMode.SourceCopy
        g.DrawRectangle(BorderPen, TextRect)
    End Sub

    ''' <summary>
    ''' Places the box 10 pixels below and to the right of the cursor, and flips it to the left or
    ''' upward when it would cross the right or bottom edge. With Width 500, cursor x 450 and text
    ''' 60 wide, 450 + 60 + 16 = 526 is not less than 500, so x becomes 450 - 60 - 10 = 380.
    ''' </summary>
    Private Function GetInfoRect(ByVal Pos As Point, ByVal TextSize As SizeF) As Rectangle
        If Pos.X + TextSize.Width + (TextContrast + 6) < Width AndAlso
           Pos.Y + TextSize.Height + (TextContrast + 6) < Height Then
            Return New Rectangle(Pos.X + TextContrast, Pos.Y + TextContrast, _
                                 CInt(TextSize.Width) + 6, CInt(TextSize.Height) + 6)
        ElseIf Pos.X + TextSize.Width + (TextContrast + 6) < Width AndAlso
               Pos.Y + TextSize.Height + (TextContrast + 6) >= Height Then
            Return New Rectangle(Pos.X + TextContrast, Pos.Y - CInt(TextSize.Height) - TextContrast, _
                                 CInt(TextSize.Width) + 6, CInt(TextSize.Height) + 6)
        ElseIf Pos.X + TextSize.Width + (TextContrast + 6) >= Width AndAlso
               Pos.Y + TextSize.Height + (TextContrast + 6) < Height Then
            Return New Rectangle(Pos.X - CInt(TextSize.Width) - TextContrast, Pos.Y + TextContrast, _
                                 CInt(TextSize.Width) + 6, CInt(TextSize.Height) + 6)
        ElseIf Pos.X + TextSize.Width + (TextContrast + 6) >= Width AndAlso
               Pos.Y + TextSize.Height + (TextContrast + 6) >= Height Then
            Return New Rectangle(Pos.X - CInt(TextSize.Width) - TextContrast, Pos.Y - CInt(TextSize.Height) - TextContrast, _
                                 CInt(TextSize.Width) + 6, CInt(TextSize.Height) + 6)
        Else
            Return New Rectangle(Width - CInt(TextSize.Width) - 7, 0, _
                                 CInt(TextSize.Width) + 6, CInt(TextSize.Height) + 6)
        End If
    End Function

#End Region

End Class
End Namespace
