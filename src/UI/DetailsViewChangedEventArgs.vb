Namespace UI
''' <summary>
''' Event data holding a start and an end index, both fixed at construction and readonly afterwards;
''' hidden from COM.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class DetailsViewChangedEventArgs : Inherits EventArgs

    Friend ReadOnly StartIndex As Integer
    Friend ReadOnly EndIndex As Integer

    Friend Sub New(ByVal StartIndex As Integer, ByVal EndIndex As Integer)
        Me.StartIndex = StartIndex
        Me.EndIndex = EndIndex
    End Sub
End Class
End Namespace
