Namespace UI
Partial Friend NotInheritable Class ChartControl

#Region "Copy Image"

    Private Sub ContextCopyImage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextCopyImage.Click
        Dim i As Bitmap = CreateImage()
        ' Click handlers run on the UI thread, which Clipboard requires.
        Clipboard.SetImage(i)
    End Sub

#End Region

#Region "Save Image"

    Private Sub ContextSaveImage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextSaveImage.Click
        Using dlg As New SaveFileDialog
            dlg.Filter = App.L("ChartControl.Context.SaveImageFilter")
            If dlg.ShowDialog = DialogResult.OK Then
                ' FilterIndex is 1-based, so the localized filter must list PNG, BMP and JPEG in
                ' exactly this order. The image rendered through CreateImage is released after.
                Using Img As Bitmap = CreateImage()
                    Select Case dlg.FilterIndex
                        Case 1
                            Img.Save(dlg.FileName, Imaging.ImageFormat.Png)
                        Case 2
                            Img.Save(dlg.FileName, Imaging.ImageFormat.Bmp)
                        Case 3
                            Img.Save(dlg.FileName, Imaging.ImageFormat.Jpeg)
                        Case Else
                            Throw New Exception("Whoops! Unsupported file type selected!")
                    End Select
                End Using
            End If
        End Using
    End Sub

#End Region

    '--------------------------------------------------------------------------------------------------------
    'ConrolStructur
    '--------------------------------------------------------------------------------------------------------
    '|Border------------------------------------------------------------------------------------------------|
    '|                                           |Scale                                            |        |
    '|                                           |     Chart                                       |        |
    '|----------------------------------------------------------------------------------------------|        |
    '|               |      |                                                                       |        |
    '|               |      |                                                                       |        |
    '|               |      |                                                                       |        |
    '|               |      |                                                                       |        |
    '|               |      |                                                                       |        |
    '|     Scale     | Zero |                                  Chart                                |  Scale |
    '|               |      |                                                                       |        |
    '|               |      |                                                                       |        |
    '|               |      |                                                                       |        |
    '|               |      |                                                                       |        |
    '|----------------------------------------------------------------------------------------------|        |
    '|                                           |Zero                                             |        |
    '|                                           | Line                                            |        |
    '|                                           |     Chart                                       |        |
    '----------------------------------------------------------------------------------------------------------

#Region "Update Components"

    ''' <summary>
    ''' Creates the base background of the control
    ''' </summary>
    ''' <remarks>Includes the Border, Background and Border's background</remarks>
    Friend Sub CreateBackground()
        SyncLock BackLock
            If ControlBackground IsNot Nothing Then ControlBackground.Dispose()
            ' 32 bpp: Mono's libgdiplus paints nothing on screen when a 24 bpp bitmap of exactly the
            ' control's size is drawn into its double buffer.
            ControlBackground = New Bitmap(Width, Height, Imaging.PixelFormat.Format32bppRgb)
            Using g As Graphics = Graphics.FromImage(ControlBackground)
                ' No smoothing, so the 1 px border stays crisp.
                g.SmoothingMode = Drawing2D.SmoothingMode.None
                g.Clear(BackgroundColor)
                ' DrawRectangle covers width + 1 pixels, so 1 is subtracted to keep the right and
                ' bottom edges inside the bitmap. A width of 300 spans columns 0 to 299.
                g.DrawRectangle(BorderPen, 0, 0, Me.Width - 1 - HalfBorderWidthInt, Me.Height - 1 - HalfBorderWidthInt)
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Destroys all the bitmaps and data, but not the background, because the background must
    ''' remain the same until the control will be resized
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DestroyContent()
        If LegendImage IsNot Nothing Then
            LegendImage.Dispose()
            LegendImage = Nothing
        End If
        If ChartImage IsNot Nothing Then
            ChartImage.Dispose()
            ChartImage = Nothing
        End If
        ' An inverted range, so any reading lies outside it.
        MinToUse = Double.MaxValue
        MaxToUse = Double.MinValue
    End Sub

#End Region

#Region "Create Image / Print"

    Private IsInCreateImage As Boolean

    ''' <summary>
    ''' Prepares a high quality image to save it
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CreateImage() As Bitmap
        'Create a new bitmap. If you will copy the current image, it
        '... will automatically resized.
        IsInCreateImage = True
        ' The image has the on-screen pixel size. Refresh paints synchronously while
        ' IsInCreateImage suppresses the tooltip.
        Dim ret As New Bitmap(Width, Height, Imaging.PixelFormat.Format24bppRgb)
        MyBase.Refresh()
        DrawToBitmap(ret, New Rectangle(0, 0, Me.Width, Me.Height))
        IsInCreateImage = False
        Return ret
    End Function

#End Region

#Region "Text Rendering Mode"

    Private Enum QualityMode
        Normal
        LQ
        HQ
    End Enum

    ''' <summary>
    ''' Only LQ differs here. Normal and HQ both get ClearType.
    ''' </summary>
    Private Sub SetupTextQuality(ByVal g As Graphics)
        If Quality = QualityMode.LQ Then
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
        Else
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            g.TextContrast = TextContrast
        End If
    End Sub

#End Region

End Class
End Namespace
