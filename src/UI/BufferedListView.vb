Namespace UI
''' <summary>
''' A ListView that paints double-buffered, so the log does not flicker while rows arrive.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class BufferedListView : Inherits ListView
    Friend Sub New()
        DoubleBuffered = True
    End Sub
End Class
End Namespace
