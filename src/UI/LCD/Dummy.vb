Namespace UI.LCD
''' <summary>
''' Declares nothing of its own; all behavior comes from TelviZa_4960.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class Dummy : Inherits TelviZa_4960
End Class
End Namespace
