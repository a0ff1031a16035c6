Imports System.Drawing.Drawing2D

Namespace UI
Partial Friend NotInheritable Class ChartControl

#Region "Prepare Legend / Create Chart"

    ''' <summary>
    ''' Horizontal room in the legend beside its widest text: 3 px on the left, 3 px on the right
    ''' (GetTextRect leaves them, the last one is the legend's border line against the chart).
    ''' </summary>
    Private Const LegendPadding As Integer = 6

    ''' <summary>
    ''' Lays out the legend at the left and the chart to its right, both inside the 1 px border, and
    ''' fills the legend's values, texts and positions. The width of the legend follows its widest
    ''' text, so the texts are made before the bounds, and the positions after them, because
    ''' GetYPos scales to ChartBounds.Height.
    ''' </summary>
    Private Sub PrepareLegend()
        LegendValues = CalculateLegendValues()

        ' Labels are rounded to tenths of their SI prefix (CalculateLegendValues), the texts alike.
        ' The unit is the first reading's, as for the fill colour.
        Dim Unit As String = ChartData(0).Unit
        LegendTexts = New String(LegendValues.Length - 1) {}
        LegendTextMaxDimension = Size.Empty
        For i As Integer = 0 To LegendValues.Length - 1
            If App.IsNumeric(LegendValues(i)) Then
                LegendTexts(i) = Core.DataStore.UnitValueToString(LegendValues(i), Unit, -1)
            Else
                LegendTexts(i) = ChrW(8734) & " " & Unit
            End If
            ' The zero label is drawn bold, so it is measured bold.
            Dim TextSize As SizeF = MeasureGraphics.MeasureString(LegendTexts(i), If(LegendValues(i) = 0, LegendFontBold, LegendFont))
            LegendTextMaxDimension.Width = Math.Max(LegendTextMaxDimension.Width, CInt(Math.Ceiling(TextSize.Width)))
            LegendTextMaxDimension.Height = Math.Max(LegendTextMaxDimension.Height, CInt(Math.Ceiling(TextSize.Height)))
        Next

        Dim Border As Integer = CInt(BorderWidth)
        LegendBounds = New Rectangle(Border, Border, LegendTextMaxDimension.Width + LegendPadding, Height - 2 * Border)
        ChartBounds = New Rectangle(LegendBounds.Right, Border, Width - Border - LegendBounds.Right, Height - 2 * Border)

        ' GetYPos reads the length of LegendPositions and, with +Infinity at index 0, index 1 as the
        ' room kept above the finite values. That room starts as one label step and becomes the
        ' top finite label's own position once it is computed.
        LegendPositions = New Single(LegendValues.Length - 1) {}
        If LegendValues.Length > 1 AndAlso Not App.IsNumeric(LegendValues(0)) Then
            LegendPositions(1) = CSng(ChartBounds.Height / LegendValues.Length)
        End If
        For i As Integer = 0 To LegendValues.Length - 1
            LegendPositions(i) = GetYPos(LegendValues(i))
        Next
    End Sub

    ''' <summary>
    ''' Draws the readings of ChartData into ChartImage: background, grid lines, the gradient fill
    ''' under the line, the zero line if 0 lies in the range, and the line in the unit's colour.
    ''' Reading i is at x = i * PtWidth. The next Update only redraws this image unless the size,
    ''' the range or ForceRedraw ask for more.
    ''' </summary>
    Private Sub CreateChart()
        Dim Count As Integer = ChartData.Count
        Dim Points(Count - 1) As PointF
        For i As Integer = 0 To Count - 1
            Points(i) = New PointF(CSng(i * PtWidth), GetYPos(ChartData(i).UnitValue))
        Next

        ' The fill closes the line down to the bottom edge.
        Dim Area(Count + 1) As PointF
        Points.CopyTo(Area, 0)
        Area(Count) = New PointF(Points(Count - 1).X, ChartBounds.Height)
        Area(Count + 1) = New PointF(0, ChartBounds.Height)

        Dim LinePen As Pen
        Select Case ChartData(0).Unit
            Case "V" : LinePen = VoltPen
            Case "A" : LinePen = AmperePen
            Case Else : LinePen = OtherPen
        End Select

        SetupFillBrush()
        SyncLock ChartLock
            If ChartImage IsNot Nothing Then ChartImage.Dispose()
            ChartImage = New Bitmap(ChartBounds.Width, ChartBounds.Height, Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(ChartImage)
                g.Clear(BackgroundColor)
                ' Low draws hard edges, Normal smooths the line, High also places pixels exactly.
                Select Case Quality
                    Case QualityMode.LQ
                        g.SmoothingMode = SmoothingMode.None
                    Case QualityMode.Normal
                        g.SmoothingMode = SmoothingMode.AntiAlias
                    Case QualityMode.HQ
                        g.SmoothingMode = SmoothingMode.HighQuality
                        g.PixelOffsetMode = PixelOffsetMode.HighQuality
                        g.CompositingQuality = CompositingQuality.HighQuality
                End Select
                DrawGridLines(g)
                g.FillPolygon(FillBrush, Area)
                If MinToUse <= 0 AndAlso MaxNumToUse >= 0 Then
                    Dim Zero As Single = GetYPos(0)
                    g.DrawLine(ZeroPen, 0, Zero, ChartBounds.Width, Zero)
                End If
                g.DrawLines(LinePen, Points)
            End Using
        End SyncLock

        LastSize = Size
        ForceRedraw = False
    End Sub

#End Region

End Class
End Namespace
