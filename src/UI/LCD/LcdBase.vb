' Base for the meter display controls: a fixed-size, double-buffered control whose OnPaint fills
' the background, draws a one-pixel border and then leaves the Graphics in point units for the
' drawing a subclass adds after calling it. Shared helpers render text in four LCD font sizes,
' three symbols and a tick bargraph, all using the class's shared brushes, pens and fonts. Setting
' Data repaints the control, and a context menu copies or saves the current rendering as a bitmap.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports TelviZa.Devices

Namespace UI.LCD
<System.Runtime.InteropServices.ComVisible(False)> _
Friend MustInherit Class LcdBase
    Inherits Control

#Region "Static Members (deklarative Kariesbekämpfung)"

    Friend Shared ReadOnly SmallLcdFont As Font
    Friend Shared ReadOnly LcdFont As Font
    Friend Shared ReadOnly BigLcdFont As Font
    Friend Shared ReadOnly VeryBigLcdFont As Font

    Friend Shared ReadOnly BackBrush As SolidBrush
    Friend Shared ReadOnly BorderPen As Pen
    Friend Shared ReadOnly ForePen As Pen
    Friend Shared ReadOnly ForeBrush As SolidBrush
    Friend Shared ReadOnly GrayBrush As SolidBrush
    Private Shared ReadOnly SymbolSize As Size
    Private Shared ReadOnly symBatt, symCont, symDiode As Icon
    ''' <summary>
    ''' When set, DrawLCD uses plain DrawString output instead of drawing the decimal point
    ''' separately.
    ''' </summary>
    Private Shared ReadOnly Fallback As Boolean

#End Region

    ' private, da man mit Data = Device arbeitet, statt mit _Data.
    Private _Data As Device

    Friend Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.FixedHeight, True)
        SetStyle(ControlStyles.FixedWidth, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, True)

        ' 236 x 153 pixels at 96 DPI, with both sides scaled by the horizontal DPI. At 144 DPI
        ' this gives 354 x 230, since CInt rounds 229.5 to the even 230.
        Dim Size As New Size( _
           CInt(236.0F * Helper.DpiX / 96.0F), _
           CInt(153.0F * Helper.DpiX / 96.0F))
        Me.Size = Size
        ' Equal minimum and maximum pin the size, so layout cannot stretch the control.
        MyBase.MinimumSize = Size
        MyBase.MaximumSize = Size

        MyBase.ContextMenu = Context
        Context.MenuItems.AddRange( _
           New MenuItem() {ContextCopyImage, ContextSaveImage})
        SetText()
    End Sub

    ''' <summary>
    ''' Calling this again re-reads the localized menu texts.
    ''' </summary>
    Friend Sub SetText()
        ContextCopyImage.Text = App.L("LCD.Context.CopyImage")
        ContextSaveImage.Text = App.L("LCD.Context.SaveImage")
    End Sub

#Region "Properties"

    Friend Property Data() As Device
        Get
            Return Me._Data
        End Get
        Set(ByVal Value As Device)
            Me._Data = Value
            ' Any change of the device repaints the control.
            Me.Invalidate()
        End Set
    End Property

#End Region

#Region "Methods"

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.PageUnit = GraphicsUnit.Pixel
        e.Graphics.FillRectangle(BackBrush, e.ClipRectangle)
        ' Width - 1 and Height - 1 because a one-pixel pen outline covers one pixel past the
        ' rectangle's size.
        e.Graphics.DrawRectangle(BorderPen, New Rectangle(0, 0, Width - 1, Height - 1))
        ' Left in points for the subclass drawing that follows the base call.
        e.Graphics.PageUnit = GraphicsUnit.Point
    End Sub

    Friend Shared Sub DrawSmallLCD(ByVal Text As String, ByVal Position As Point, _
                              ByVal g As Graphics)
        DrawLCD(LcdBase.SmallLcdFont, Text, Position, g)
    End Sub

    Friend Shared Sub DrawLCD(ByVal Text As String, ByVal Position As Point, _
                              ByVal g As Graphics)
        DrawLCD(LcdBase.LcdFont, Text, Position, g)
    End Sub

    Friend Shared Sub DrawBigLCD(ByVal Text As String, ByVal Position As Point, _
                                 ByVal g As Graphics)
        DrawLCD(LcdBase.BigLcdFont, Text, Position, g)
    End Sub

    Friend Shared Sub DrawVeryBigLCD(ByVal Text As String, ByVal Position As Point, _
                                     ByVal g As Graphics)
        DrawLCD(LcdBase.VeryBigLcdFont, Text, Position, g)
    End Sub

    Private Shared Sub DrawLCD(ByVal Font As Font, ByVal Text As String, ByVal Position As Point, _
                               ByVal g As Graphics)
        If Fallback Then
            g.DrawString(Text, Font, ForeBrush, Position.X, Position.Y)
        Else
            ' The dot is drawn on its own as DotPos - 1 spaces then ".", so it lands in the cell
            ' of the digit before it; the digits are then drawn without dots at the same origin.
            ' For "12.34" this draws " ." over "1234". A dot at index 0, or no dot at all, draws
            ' only the digits, and any further dots are dropped.
            Dim DotPos As Integer = Text.IndexOf("."c)
            If DotPos > 0 Then g.DrawString(New String(" "c, DotPos - 1) & ".", Font, ForeBrush, Position.X, Position.Y)
            g.DrawString(Text.Replace(".", ""), Font, ForeBrush, Position.X, Position.Y)
        End If
    End Sub

    Friend Shared Sub DrawSymbol(ByVal Symbol As LcdSymbol, ByVal Position As Point, ByVal g As Graphics)
        ' Positions are given in 96-DPI pixels and scaled to the screen; for example, X 48 becomes
        ' 60 at 120 DPI.
        Dim DpiPosition As New Point( _
           CInt(Position.X / 96.0 * Helper.DpiX), _
           CInt(Position.Y / 96.0 * Helper.DpiY))

        Select Case Symbol
            Case LcdSymbol.Battery : g.DrawIcon(symBatt, New Rectangle(DpiPosition, SymbolSize))
            Case LcdSymbol.Continuity : g.DrawIcon(symCont, New Rectangle(DpiPosition, SymbolSize))
            Case LcdSymbol.Diode : g.DrawIcon(symDiode, New Rectangle(DpiPosition, SymbolSize))
            Case Else : Throw New InvalidOperationException("Unknown LCD symbol!")
        End Select
    End Sub

    Friend Shared Sub DrawBargraph(ByVal Value As Integer, ByVal Maximum As Integer, _
                ByVal MaxIsOL As Boolean, ByVal Position As Point, ByVal g As Graphics)

        ' The bars show the magnitude; the sign only adds the minus bar drawn next.
        Dim Scale% = Math.Abs(Value)
        g.SmoothingMode = SmoothingMode.AntiAlias

        If Value < 0 Then g.FillRectangle(ForeBrush, Position.X, Position.Y + 6, 5, 2)

        ' Abstände berechnen
        Dim Spacing!
        ' The first matching Case wins, so 25 gives 4, 50 gives 3, 70 gives 2.25, and anything
        ' above 70 gives 1.5.
        Select Case Maximum
            Case 0 To 25 : Spacing = 4
            Case 25 To 50 : Spacing = 3
            Case 50 To 70 : Spacing = 2.25
            Case Else : Spacing = 1.5
        End Select

        ' Striche zeichnen
        For i% = 0 To Maximum
            ' Ticks run from 0 to Maximum inclusive. Every tenth is long with a dot below; the
            ' rest are short with a tiny square. A tick's bar is drawn only while Scale reaches
            ' it. For Value -23 and Maximum 40: spacing 3, a minus sign, bars on ticks 0 through
            ' 23, and the last tick 8 + 120 units right of Position.X.
            Dim X! = Position.X + 8 + i * Spacing
            If i Mod 10 = 0 Then ' langer Strich
                If Scale >= i Then g.DrawLine(ForePen, X, Position.Y, X, Position.Y + 10)
                g.FillEllipse(ForeBrush, X - 1.125F, Position.Y + 13.5F, 2.25F, 2.25F)
            Else ' kurzer Strich
                If Scale >= i Then g.DrawLine(ForePen, X, Position.Y + 3, X, Position.Y + 10)
                g.FillRectangle(ForeBrush, X, Position.Y + 14.2F, 0.5F, 0.5F)
            End If
        Next i

        ' Overload
        If Scale > Maximum OrElse (Scale = Maximum AndAlso MaxIsOL <> False) Then
            ' Overload marker shown when the magnitude passes Maximum, or equals it and MaxIsOL is
            ' set; it sits two units right of the last tick.
            Dim X! = Position.X + 10 + Maximum * Spacing
            g.FillRectangle(ForeBrush, X, Position.Y + 3, 3, 7.4F)
        End If

        ' Restores the default, so later drawing on the same Graphics is not anti-aliased.
        g.SmoothingMode = SmoothingMode.None
    End Sub

    Protected Sub GrayOut(ByVal g As Graphics)
        ' Pixel units make the gray cover exactly the inside of the border; point units are
        ' restored for the drawing that follows.
        g.PageUnit = GraphicsUnit.Pixel
        g.FillRectangle(GrayBrush, 1, 1, Width - 2, Height - 2)
        g.PageUnit = GraphicsUnit.Point
    End Sub

    Private Function CreateImage() As Bitmap
        Dim B As New Bitmap(Width, Height, PixelFormat.Format24bppRgb)
        ' Refresh paints synchronously, so the bitmap shows the current Data before DrawToBitmap
        ' copies it. The caller owns the returned bitmap.
        Refresh()
        DrawToBitmap(B, New Rectangle(0, 0, Width, Height))
        Return B
    End Function

#End Region

#Region "Speichern und Context Menu"

    Private WithEvents Context As New ContextMenu
    Private WithEvents ContextCopyImage As MenuItem = New MenuItem
    Private WithEvents ContextSaveImage As MenuItem = New MenuItem

    Private Sub ContextCopyImage_Click(ByVal sender As Object, ByVal e As EventArgs) _
       Handles ContextCopyImage.Click
        Clipboard.SetImage(CreateImage())
    End Sub

    Private Sub ContextSaveImage_Click(ByVal sender As Object, ByVal e As EventArgs) _
       Handles ContextSaveImage.Click
        Using Sfd As New SaveFileDialog
            Sfd.Filter = App.L("LCD.Context.SaveImageFilter")
            ' Cancelling the dialog returns before any image is created.
            If Not Sfd.ShowDialog = DialogResult.OK Then Return

            ' FilterIndex is 1-based and must follow the entry order of the translated filter:
            ' PNG, BMP, then JPEG. The image is released after.
            Using Img As Bitmap = CreateImage()
                Select Case Sfd.FilterIndex
                    Case 1 : Img.Save(Sfd.FileName, ImageFormat.Png)
                    Case 2 : Img.Save(Sfd.FileName, ImageFormat.Bmp)
                    Case 3 : Img.Save(Sfd.FileName, ImageFormat.Jpeg)
                    Case Else : Throw New App.DeveloperOutOfCoffeeException("Whoops! Unsupported file type selected!")
                End Select
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
