Namespace UI.LCD
''' <summary>
''' The display of the TelviZa 4960: the primary value big with its range and unit, the secondary
''' value small below it, the battery symbol and a bargraph of the primary. Without data it is
''' grayed out. Devices without an LCD of their own are shown on this one too.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class TelviZa_4960 : Inherits LcdBase

    ''' <summary>
    ''' Segments of the bargraph.
    ''' </summary>
    Private Const BarMaximum As Integer = 50
    ''' <summary>
    ''' Digits the display shows, like the meter's five-digit readout.
    ''' </summary>
    Private Const Digits As Integer = 5

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' The base fills the background and draws the border, then leaves PageUnit at Point: every
        ' position below is in points. Mono's GDI+ places text at the position taken as pixels
        ' (a quarter less), so the rows are laid out to keep clear of each other either way: the
        ' unit sits right of the value and below its digits, the secondary value below that.
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        Dim Frame As Devices.Device = Data
        If Frame Is Nothing Then GrayOut(g) : Return

        If Frame.Batt Then DrawSymbol(LcdSymbol.Battery, New Point(160, 3), g)

        If Double.IsPositiveInfinity(Frame.Primary.Value) Then
            DrawBigLCD("  OL", New Point(2, 12), g)
            DrawBargraph(BarMaximum + 1, BarMaximum, True, New Point(4, 88), g)
        Else
            DrawBigLCD(FormatValue(Frame.Primary.Value), New Point(2, 12), g)
            DrawBargraph(BarValue(Frame.Primary.Value), BarMaximum, False, New Point(4, 88), g)
        End If
        DrawLCD(Frame.Primary.Range & Frame.Primary.Unit, New Point(120, 50), g)

        ' A reading without a unit is no secondary reading.
        If Not String.IsNullOrEmpty(Frame.Secondary.Unit) Then
            Dim Text As String = If(Double.IsPositiveInfinity(Frame.Secondary.Value), "OL", FormatValue(Frame.Secondary.Value))
            DrawSmallLCD(Text & " " & Frame.Secondary.Range & Frame.Secondary.Unit, New Point(4, 70), g)
        End If
    End Sub

    ''' <summary>
    ''' Digits left of the dot, at least one: 0.5 has 1, 12.3 has 2.
    ''' </summary>
    Private Shared Function IntegerDigits(ByVal Value As Double) As Integer
        If Math.Abs(Value) < 1.0R Then Return 1
        Return CInt(Math.Floor(Math.Log10(Math.Abs(Value)))) + 1
    End Function

    ''' <summary>
    ''' The value with as many decimals as the five digits leave, with a dot: 1.5 gives "1.5000",
    ''' -12.3456 gives "-12.346", 123456 gives "123456".
    ''' </summary>
    Private Shared Function FormatValue(ByVal Value As Double) As String
        Return Value.ToString("F" & Math.Max(0, Digits - IntegerDigits(Value)).ToString(App.ICul), App.ICul)
    End Function

    ''' <summary>
    ''' The bargraph shows the value as a share of its decade, signed: 12.3 of 100 is 6 of 50
    ''' segments.
    ''' </summary>
    Private Shared Function BarValue(ByVal Value As Double) As Integer
        Return CInt(Value / 10.0R ^ IntegerDigits(Value) * BarMaximum)
    End Function

End Class
End Namespace
