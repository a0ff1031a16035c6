' Lets the user zoom into part of the chart by dragging, leave that zoom from the context menu,
' and pick how much recent time is shown. A left press inside the chart arms IsMouseDown, and each
' move updates MouseDownEnd and repaints, so DrawSelection shades the span. On release, PtWidth
' turns the span into indexes, ChartData is replaced by that region, and IsInDetail makes Update
' keep it. While ContextOpen is set, presses and releases are ignored.
Imports System.Drawing.Drawing2D

Namespace UI
Partial Friend NotInheritable Class ChartControl

#Region "Mouse Events / Detail View"

    ''' <summary>
    ''' Starts selecting data
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' ContextOpen stays set for a second after the menu collapses, so the click that dismissed
        ' the menu does not start a drag.
        If ContextOpen Then Exit Sub
        ' The anchor is reset only when no drag is running, so a second left press in the middle
        ' of a drag keeps the first start point.
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso IsMouseDown = False Then
            MouseDownStart = e.Location.X
            MouseDownEnd = e.Location.X
        End If
        If e.Location.X >= ChartBounds.Left AndAlso
           e.Location.X <= ChartBounds.Right Then
            ' A right press inside the chart clears IsMouseDown and cancels a drag. A press
            ' outside the chart records the anchor but arms nothing, so its release does not zoom.
            IsMouseDown = e.Button = Windows.Forms.MouseButtons.Left
            Me.Invalidate()
        End If
        MyBase.OnMouseDown(e)
    End Sub

    ''' <summary>
    ''' Stops selecting data and shows only data in that time frame
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        If ContextOpen Then Exit Sub
        'Fix for the demo mode bug; Prevent the application from freezing
        'This will occure if you open the Demo file and click with the mouse inside the chart area
        If PtWidth = 0 Then Return
        ' Only a drag that began inside the chart zooms.
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso IsMouseDown Then
            IsMouseDown = False
            MouseDownEnd = e.Location.X
            If MouseDownStart = MouseDownEnd Then Exit Sub

            Dim Start = Math.Min(MouseDownStart, MouseDownEnd)
            Dim [End] = Math.Max(MouseDownStart, MouseDownEnd)

            If Start < ChartBounds.Left Then Start = ChartBounds.Left
            If [End] > ChartBounds.Right Then [End] = ChartBounds.Right

            ' Pixels become rounded indexes into ChartData. With Left 50 and PtWidth 2.5, x 100
            ' gives (100 - 50) / 2.5 = 20, and x 180 gives 52.
            Dim rStart = CInt((Start - ChartBounds.Left) / PtWidth)
            Dim rEnd = CInt(([End] - ChartBounds.Left) / PtWidth)

            ' The offset of the data that was on screen is added to the reported indexes. With
            ' offset 100, the region 20..52 is reported as 120..152.
            Dim OldOffset = ChartData.StartOffset
            ChartData = ChartData.GetRegionData(rStart, rEnd)

            ' This must be set before Update runs, because otherwise Update reloads ChartData from
            ' App.Data or the DataRange window.
            IsInDetail = True
            ContextCloseDetail.Visible = True
            ContextShow.Visible = False

            ' ForceRedraw makes Update rebuild the background and the legend for the new value
            ' range.
            ForceRedraw = True
            Update()
            Invalidate()

            RaiseEvent DetailsViewChanged(Me, New DetailsViewChangedEventArgs(rStart + OldOffset, OldOffset + rEnd))
        End If
        MyBase.OnMouseUp(e)
    End Sub

    ''' <summary>
    ''' Selects data
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' MouseDownEnd is tracked even outside the chart, because DrawSelection and OnMouseUp
        ' clamp it. Every move repaints, so both the shading and the tooltip crosshair follow the
        ' mouse.
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso IsMouseDown Then MouseDownEnd = e.Location.X
        MyBase.OnMouseMove(e)
        Invalidate()
    End Sub

    Private Sub DrawSelection(ByVal g As Graphics)
        If Not IsMouseDown Then Exit Sub
        Dim Start As Integer = Math.Min(MouseDownStart, MouseDownEnd)
        Dim [End] As Integer = Math.Max(MouseDownStart, MouseDownEnd)
        If Start < ChartBounds.Left Then Start = ChartBounds.Left
        If [End] > ChartBounds.Right Then [End] = ChartBounds.Right
        ' SourceOver lets the half-transparent brush blend with the chart underneath. The mode is
        ' then switched to SourceCopy for the drawing that follows.
        g.CompositingMode = CompositingMode.SourceOver
        g.FillRectangle(DetailsSelectionBrush, Start, 0, [End] - Start, Me.Height)
        g.CompositingMode = CompositingMode.SourceCopy
    End Sub

    Private Sub DrawDetailsText(ByVal g As Graphics)
        If Not IsInDetail Then Exit Sub
        SetupTextQuality(g)
        'Get the drawing rectangle
        Dim Size As SizeF = g.MeasureString(App.L("ChartControl.Details.Header"), DetailsFont)
        Dim Rect As Rectangle
        ' The badge sits in the top-right corner. For text 80 pixels wide, x is Width - 87 and the
        ' width is 86, so it ends one pixel inside the right edge.
        Rect = New Rectangle(Me.Width - CInt(Size.Width) - 7, 0, CInt(Size.Width) + 6, CInt(Size.Height) + 6)
        g.CompositingMode = CompositingMode.SourceOver
        g.FillRectangle(DetailsBackBrush, Rect)
        g.DrawString(App.L("ChartControl.Details.Header"), DetailsFont, DetailsTextBrush, Rect.X + 3, Rect.Y + 3)
        g.CompositingMode = CompositingMode.SourceCopy
        g.DrawRectangle(BorderPen, Rect)
    End Sub

#End Region

#Region "Context Handlers"

    Private Sub ContextCloseDetail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextCloseDetail.Click
        IsInDetail = False
        ContextCloseDetail.Visible = False
        ContextShow.Visible = True
        RaiseEvent DetailsViewChanged(Me, New DetailsViewChangedEventArgs(-1, -1))
        ' With the full data and a zero DataRange, Update shows the whole dataset again.
        ChartData = App.Data
        DataRange = TimeSpan.Zero
        Me.Update()
    End Sub

    Private Sub ContextShow_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextShow.Popup
        ' A DataRange other than these four values leaves every item unchecked.
        ContextShowAll.Checked = DataRange = TimeSpan.Zero
        ContextShowLastMin.Checked = DataRange = TimeSpan.FromMinutes(1)
        ContextShowLast10Min.Checked = DataRange = TimeSpan.FromMinutes(10)
        ContextShowLast30Min.Checked = DataRange = TimeSpan.FromMinutes(30)
    End Sub

    Private Sub ContextShowAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextShowAll.Click
        DataRange = TimeSpan.Zero
        Me.Update()
    End Sub

    Private Sub ContextShowLastMin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextShowLastMin.Click
        DataRange = TimeSpan.FromMinutes(1)
        Me.Update()
    End Sub

    Private Sub ContextShowLast10Min_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextShowLast10Min.Click
        DataRange = TimeSpan.FromMinutes(10)
        Me.Update()
    End Sub

    Private Sub ContextShowLast30Min_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextShowLast30Min.Click
        DataRange = TimeSpan.FromMinutes(30)
        Me.Update()
    End Sub

#End Region

End Class
End Namespace
