Namespace Connection
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class UsbHid : Inherits ConnectionBase

    Friend Sub New(ByVal Owner As Control)
        MyBase.New(Owner)
    End Sub

    Friend Overrides Sub Connect(ByVal Settings As String)
        Throw New NotImplementedException
    End Sub

    Friend Overrides Sub Disconnect()
        Throw New NotImplementedException
    End Sub

    Friend Overrides ReadOnly Property IsConnected() As Boolean
        Get
            Throw New NotImplementedException
        End Get
    End Property

End Class
End Namespace
