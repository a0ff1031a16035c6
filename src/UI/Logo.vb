' Shows the product wordmark as a fixed-size control. The constructor renders it once into a
' bitmap used as the background, so no painting code of its own runs afterwards. Each text is
' drawn twice: first with the shadow brush one point right and down, then with the logo brush on
' top.
Imports System.Drawing.Imaging, System.Drawing.Text

Namespace UI
Friend NotInheritable Class Logo : Inherits Control

    Private Shared ReadOnly LogoFont As _
       New Font(Helper.HelveticaBlack, 29, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline, GraphicsUnit.Point)
    Private Shared ReadOnly LogoRFont As _
       New Font(Helper.HelveticaBlack, 10, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)
    Private Shared ReadOnly SubFont As _
       New Font(Helper.HelveticaBlack, 12, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)

    Private Shared ReadOnly LogoBrush As New SolidBrush(Color.FromArgb(&HFF184797))
    Private Shared ReadOnly LogoShadow As New SolidBrush(Color.FromArgb(&H55000000))

    Friend Sub New()
        BackColor = SystemColors.Control
        ' 236 x 59 pixels at 96 DPI, scaled by the horizontal DPI. The text coordinates below are
        ' in points, so they scale along with it.
        Dim Size As New Size( _
           CInt(236.0F * Helper.DpiX / 96.0F), _
           CInt(59.0F * Helper.DpiX / 96.0F))
        Me.Size = Size
        MyBase.MinimumSize = Size
        MyBase.MaximumSize = Size

        Dim b As Bitmap = New Bitmap(Me.Size.Width, Size.Height, PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(BackColor)
            g.PageUnit = GraphicsUnit.Point
            g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            ' 12 is the highest contrast GDI+ accepts.
            g.TextContrast = 12

            g.DrawString("TelviZa", LogoFont, LogoShadow, 1, -4)
            g.DrawString("®", LogoRFont, LogoShadow, 163, -2)
            g.DrawString("ENV TOOL", SubFont, LogoShadow, 90, 31)

            g.DrawString("TelviZa", LogoFont, LogoBrush, 0, -5)
            g.DrawString("®", LogoRFont, LogoBrush, 162, -3)
            g.DrawString("ENV TOOL", SubFont, LogoBrush, 89, 30)
        End Using

        BackgroundImage = b
    End Sub
End Class
End Namespace
