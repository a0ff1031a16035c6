Namespace USB
''' <summary>
''' A USB HID device, opened through HidSharp.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class HidDevice
    Implements IDisposable

    Friend Event InputReceived As EventHandler(Of DataEventArgs)

    Public Sub Dispose() Implements IDisposable.Dispose
        Throw New NotImplementedException
    End Sub

End Class
End Namespace
