Namespace UI.LCD
''' <summary>
''' The display of the TelviZa 4960.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class TelviZa_4960 : Inherits LcdBase

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
    End Sub

End Class
End Namespace
