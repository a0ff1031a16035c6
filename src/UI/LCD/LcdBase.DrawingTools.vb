Namespace UI.LCD
Partial Friend Class LcdBase

    ''' <summary>
    ''' Seven-segment fonts looked for, in this order. Their dot takes no cell of its own, which is
    ''' what DrawLCD expects when Fallback is False.
    ''' </summary>
    Private Shared ReadOnly LcdFontNames As String() = {"LCD", "LCDMono2", "DS-Digital", "Digital-7", "DSEG7 Classic"}

    ''' <summary>
    ''' Sets the shared drawing tools once for all LCDs. Font sizes are in points, as the LCDs draw
    ''' with PageUnit Point. Without a seven-segment font a monospace font is used and Fallback is
    ''' set, so DrawLCD draws the text with its dot unchanged.
    ''' </summary>
    Shared Sub New()
        Dim Family As FontFamily = Helper.FindFamily(LcdFontNames)
        Fallback = Family Is Nothing
        If Fallback Then Family = FontFamily.GenericMonospace

        SmallLcdFont = New Font(Family, 10.0F, FontStyle.Bold, GraphicsUnit.Point)
        LcdFont = New Font(Family, 14.0F, FontStyle.Bold, GraphicsUnit.Point)
        BigLcdFont = New Font(Family, 30.0F, FontStyle.Bold, GraphicsUnit.Point)
        VeryBigLcdFont = New Font(Family, 40.0F, FontStyle.Bold, GraphicsUnit.Point)

        BackBrush = New SolidBrush(Color.FromArgb(196, 206, 186))
        BorderPen = New Pen(Color.FromArgb(96, 104, 88), 1.0F)
        ForePen = New Pen(Color.FromArgb(24, 28, 20), 1.0F)
        ForeBrush = New SolidBrush(Color.FromArgb(24, 28, 20))
        ' Half transparent, so GrayOut dims what is drawn below it.
        GrayBrush = New SolidBrush(Color.FromArgb(128, Color.Gray))

        ' The icons are 16 x 16 pixels; the LCD draws in points, and 12 points are 16 pixels at
        ' 96 DPI.
        SymbolSize = New Size(12, 12)
        symBatt = LoadIcon("Battery")
        symCont = LoadIcon("Continuity")
        symDiode = LoadIcon("Diode")
    End Sub

    ''' <summary>
    ''' The icon embedded as NS + "." + Name + ".ico".
    ''' </summary>
    Private Shared Function LoadIcon(ByVal Name As String) As Icon
        Using s As IO.Stream = GetType(LcdBase).Assembly.GetManifestResourceStream(NS & "." & Name & ".ico")
            Return New Icon(s)
        End Using
    End Function

End Class
End Namespace
