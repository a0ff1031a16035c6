Namespace UI.LCD
''' <summary>
''' The symbols LcdBase.DrawSymbol can draw.
''' </summary>
Friend Enum LcdSymbol
    Battery
    Continuity
    Diode
End Enum
End Namespace
