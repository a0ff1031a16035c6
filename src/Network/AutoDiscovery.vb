Imports System.Net

Namespace Network
''' <summary>
''' Finds copies of the program on the network over UDP: PerformSearch sends a request, every
''' copy listening on the port answers it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class AutoDiscovery
    Implements IDisposable

    ''' <summary>
    ''' A search arrived; set e.Response to answer it.
    ''' </summary>
    Friend Event RequestReceived As EventHandler(Of RequestEventArgs)
    ''' <summary>
    ''' An answer to PerformSearch arrived.
    ''' </summary>
    Friend Event ResponseReceived As EventHandler(Of ResponseEventArgs)

    Friend Sub New(ByVal Port As Integer)
        Throw New NotImplementedException
    End Sub

    Friend Sub PerformSearch(ByVal Request As Byte())
        Throw New NotImplementedException
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Throw New NotImplementedException
    End Sub

End Class

<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class RequestEventArgs : Inherits EventArgs
    Friend ReadOnly Data As Byte()
    Friend ReadOnly Source As IPEndPoint
    ''' <summary>
    ''' The answer to send back; Nothing sends none.
    ''' </summary>
    Friend Response As Byte()
    Friend Sub New(ByVal Data As Byte(), ByVal Source As IPEndPoint)
        Me.Data = Data
        Me.Source = Source
    End Sub
End Class

<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class ResponseEventArgs : Inherits EventArgs
    Friend ReadOnly Data As Byte()
    Friend ReadOnly Source As IPEndPoint
    Friend Sub New(ByVal Data As Byte(), ByVal Source As IPEndPoint)
        Me.Data = Data
        Me.Source = Source
    End Sub
End Class
End Namespace
