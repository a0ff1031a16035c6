Namespace USB
''' <summary>
''' A USB HID device, opened through HidSharp. A thread reads its input reports and raises
''' InputReceived with each, the report ID left off.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class HidDevice
    Implements IDisposable

    Friend Event InputReceived As EventHandler(Of DataEventArgs)
    ''' <summary>
    ''' Raised when reading ends for another reason than Dispose, e.g. the device was unplugged.
    ''' </summary>
    Friend Event Removed As EventHandler

    Private Stream As HidSharp.HidStream

    ''' <summary>
    ''' Opens the first HID device whose product name holds Product. Throws DeviceNotFoundException
    ''' when there is none, HidException when it can't be opened (another program holds it).
    ''' </summary>
    Friend Sub New(ByVal Product As String)
        Dim Found As HidSharp.HidDevice = HidSharp.DeviceList.Local.GetHidDevices().FirstOrDefault(Function(d) ProductName(d).Contains(Product))
        If Found Is Nothing Then Throw New Connection.DeviceNotFoundException(False)
        If Not Found.TryOpen(Stream) Then Throw New HidException("The device " & Found.DevicePath & " can't be opened.")
        Stream.ReadTimeout = Threading.Timeout.Infinite
    End Sub

    Private Shared Function ProductName(ByVal Device As HidSharp.HidDevice) As String
        Try
            Return Device.GetProductName()
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Starts reading input reports; call it once the handlers are attached.
    ''' </summary>
    Friend Sub Start()
        Dim Reader As New Threading.Thread(AddressOf ReadReports) With {.IsBackground = True, .Name = "USB HID"}
        Reader.Start(Stream)
    End Sub

    Private Sub ReadReports(ByVal State As Object)
        Dim Stream As HidSharp.HidStream = DirectCast(State, HidSharp.HidStream)
        Try
            Do
                Dim Report As Byte() = Stream.Read()
                RaiseEvent InputReceived(Me, New DataEventArgs(Report.Skip(1).ToArray()))
            Loop
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is TimeoutException
            If Me.Stream Is Stream Then RaiseEvent Removed(Me, EventArgs.Empty)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim Stream As HidSharp.HidStream = Threading.Interlocked.Exchange(Me.Stream, Nothing)
        If Stream IsNot Nothing Then Stream.Close()
    End Sub

End Class
End Namespace
