Namespace Connection
''' <summary>
''' A device on a serial port. Connect takes "PORT,baud,parity,databits,stopbits", e.g.
''' "COM3,9600,N,8,1".
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class Serial : Inherits ConnectionBase

    Private Shared ReadOnly PortList As New Lazy(Of ObjectModel.ReadOnlyCollection(Of String))(AddressOf FindComPorts)

    ''' <summary>
    ''' The serial ports, each as "PORT (description)". They are looked up once, on the first read;
    ''' where no description is known (always under Mono) it is empty, giving "PORT ()".
    ''' </summary>
    Friend Shared ReadOnly Property ComPorts() As ObjectModel.ReadOnlyCollection(Of String)
        Get
            Return PortList.Value
        End Get
    End Property

    Private Shared Function FindComPorts() As ObjectModel.ReadOnlyCollection(Of String)
        Dim Names As New List(Of String)
        Try
            For Each PortName As String In IO.Ports.SerialPort.GetPortNames()
                If Not Names.Contains(PortName) Then Names.Add(PortName)
            Next
        Catch ex As Exception When TypeOf ex Is ComponentModel.Win32Exception OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ' No port can be listed.
        End Try
        Names.Sort(StringComparer.OrdinalIgnoreCase)

        Dim Descriptions As Dictionary(Of String, String) = If(OS.Runtime = Runtimes.DotNet, FindPortDescriptions(), New Dictionary(Of String, String))
        Dim Result As New List(Of String)
        For Each PortName As String In Names
            Dim Description As String = Nothing
            If Not Descriptions.TryGetValue(PortName, Description) Then Description = ""
            Result.Add(PortName & " (" & Description & ")")
        Next
        Return Result.AsReadOnly()
    End Function

    ''' <summary>
    ''' Reads the friendly names Windows gives its ports from the device tree in the registry, e.g.
    ''' "USB Serial Port (COM3)" gives "COM3" → "USB Serial Port". This walks many keys, which is
    ''' why the main form reads ComPorts first on a pool thread.
    ''' </summary>
    Private Shared Function FindPortDescriptions() As Dictionary(Of String, String)
        Dim Result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            Using EnumKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum")
                If EnumKey Is Nothing Then Return Result
                For Each Bus As String In EnumKey.GetSubKeyNames()
                    Using BusKey As Microsoft.Win32.RegistryKey = EnumKey.OpenSubKey(Bus)
                        If BusKey Is Nothing Then Continue For
                        For Each DeviceId As String In BusKey.GetSubKeyNames()
                            Using DeviceKey As Microsoft.Win32.RegistryKey = BusKey.OpenSubKey(DeviceId)
                                If DeviceKey Is Nothing Then Continue For
                                For Each Instance As String In DeviceKey.GetSubKeyNames()
                                    Using InstanceKey As Microsoft.Win32.RegistryKey = DeviceKey.OpenSubKey(Instance)
                                        If InstanceKey Is Nothing Then Continue For
                                        Dim PortName As String = Nothing
                                        Using Parameters As Microsoft.Win32.RegistryKey = InstanceKey.OpenSubKey("Device Parameters")
                                            If Parameters IsNot Nothing Then PortName = TryCast(Parameters.GetValue("PortName"), String)
                                        End Using
                                        Dim FriendlyName As String = TryCast(InstanceKey.GetValue("FriendlyName"), String)
                                        If String.IsNullOrEmpty(PortName) OrElse String.IsNullOrEmpty(FriendlyName) Then Continue For
                                        ' The friendly name ends in " (COM3)"; the description is what comes before.
                                        Dim Suffix As String = " (" & PortName & ")"
                                        If FriendlyName.EndsWith(Suffix, StringComparison.OrdinalIgnoreCase) Then
                                            FriendlyName = FriendlyName.Substring(0, FriendlyName.Length - Suffix.Length)
                                        End If
                                        Result(PortName) = FriendlyName
                                    End Using
                                Next
                            End Using
                        Next
                    End Using
                Next
            End Using
        Catch ex As Exception When TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IO.IOException
            ' Parts of the tree can't be read; the descriptions found so far are kept.
        End Try
        Return Result
    End Function

    Friend Sub New(ByVal Owner As Control)
        MyBase.New(Owner)
    End Sub

    Private Port As IO.Stream
    Private FrameType As Type

    ''' <summary>
    ''' Opens the port in Settings, "PORT,baud,parity,databits,stopbits", and starts reading frames
    ''' of App.Device's type from it.
    ''' </summary>
    Friend Overrides Sub Connect(ByVal Settings As String)
        Dim Elm As String() = Settings.Split(","c)
        Dim Parity As IO.Ports.Parity
        Select Case Elm(2).ToUpperInvariant
            Case "E" : Parity = IO.Ports.Parity.Even
            Case "O" : Parity = IO.Ports.Parity.Odd
            Case Else : Parity = IO.Ports.Parity.None
        End Select
        Dim StopBits As IO.Ports.StopBits = If(Elm(4) = "2", IO.Ports.StopBits.Two, IO.Ports.StopBits.One)
        Dim Port As IO.Stream
        If OS.Runtime = OS.Runtimes.Mono Then
            Port = New MonoSerialStream(Elm(0), CInt(Elm(1)), Parity, CInt(Elm(3)), StopBits)
        Else
            Dim SerialPort As New IO.Ports.SerialPort(Elm(0), CInt(Elm(1)), Parity, CInt(Elm(3)), StopBits)
            SerialPort.Open()
            Port = SerialPort.BaseStream
        End If
        Port.ReadTimeout = 500
        Me.Port = Port
        FrameType = App.Device.GetType
        StartWatchdog()
        Dim Reader As New Threading.Thread(AddressOf ReadFrames) With {.IsBackground = True, .Name = "Serial"}
        Reader.Start(Port)
    End Sub

    ''' <summary>
    ''' Closes the port; no Disconnected event follows.
    ''' </summary>
    Friend Overrides Sub Disconnect()
        StopWatchdog()
        Dim Port As IO.Stream = Threading.Interlocked.Exchange(Me.Port, Nothing)
        If Port IsNot Nothing Then Port.Close()
    End Sub

    Friend Overrides ReadOnly Property IsConnected() As Boolean
        Get
            Return Me.Port IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads TelviZa 4960 frames: bytes before a start byte are skipped, a frame is the start byte
    ''' and the FrameLength - 1 bytes after it. Silence is left to the watchdog; when the port
    ''' fails, Disconnected follows.
    ''' </summary>
    Private Sub ReadFrames(ByVal State As Object)
        Dim Port As IO.Stream = DirectCast(State, IO.Stream)
        Dim Frame(Devices.TelviZa_4960.FrameLength - 1) As Byte
        Dim Count As Integer = 0
        Try
            Do While Me.Port Is Port
                Dim Got As Integer
                Try
                    Got = Port.Read(Frame, Count, If(Count = 0, 1, Frame.Length - Count))
                Catch ex As TimeoutException
                    Continue Do
                End Try
                If Got = 0 Then Throw New IO.EndOfStreamException()
                If Count = 0 AndAlso Frame(0) <> Devices.TelviZa_4960.StartByte Then Continue Do
                Count += Got
                If Count < Frame.Length Then Continue Do
                Count = 0
                Dim Data As Devices.Device = CreateFrame(FrameType, DirectCast(Frame.Clone(), Byte()))
                If Data IsNot Nothing Then OnDataRecieved(Data)
            Loop
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException
            ' The port went away, or Disconnect closed it.
            If Threading.Interlocked.CompareExchange(Me.Port, Nothing, Port) Is Port Then
                Port.Close()
                OnDisconnected()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A serial port opened through Mono's serial helper. Mono's SerialPort sets the DTR and RTS
    ''' lines on opening, which ptys and some adapters refuse; this leaves them alone. Read waits
    ''' ReadTimeout milliseconds for data and then throws TimeoutException, as SerialPort does.
    ''' </summary>
    Private NotInheritable Class MonoSerialStream : Inherits IO.Stream

        Private Fd As Integer
        Private Timeout As Integer = Threading.Timeout.Infinite

        Friend Sub New(ByVal PortName As String, ByVal BaudRate As Integer, ByVal Parity As IO.Ports.Parity, ByVal DataBits As Integer, ByVal StopBits As IO.Ports.StopBits)
            Fd = NativeMethods.open_serial(PortName)
            If Fd = -1 Then Throw New IO.IOException(PortName & ": " & New ComponentModel.Win32Exception().Message)
            If Not NativeMethods.set_attributes(Fd, BaudRate, Parity, DataBits, StopBits, IO.Ports.Handshake.None) Then
                Dim Message As String = New ComponentModel.Win32Exception().Message
                Close()
                Throw New IO.IOException(PortName & ": " & Message)
            End If
        End Sub

        Public Overrides Function Read(ByVal Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer) As Integer
            If Fd = -1 Then Throw New ObjectDisposedException("MonoSerialStream")
            Dim [Error] As Integer
            If NativeMethods.poll_serial(Fd, [Error], Timeout) = 0 Then
                If [Error] <> 0 Then Throw New IO.IOException(New ComponentModel.Win32Exception().Message)
                Throw New TimeoutException()
            End If
            Dim Got As Integer = NativeMethods.read_serial(Fd, Buffer, Offset, Count)
            If Got < 0 Then Throw New IO.IOException(New ComponentModel.Win32Exception().Message)
            Return Got
        End Function

        Public Overrides Property ReadTimeout() As Integer
            Get
                Return Timeout
            End Get
            Set(ByVal value As Integer)
                Timeout = value
            End Set
        End Property

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Dim Fd As Integer = Threading.Interlocked.Exchange(Me.Fd, -1)
            If Fd <> -1 Then NativeMethods.close_serial(Fd)
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return Fd <> -1
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Length() As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position() As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(ByVal value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Seek(ByVal Offset As Long, ByVal Origin As IO.SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(ByVal Value As Long)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Write(ByVal Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer)
            Throw New NotSupportedException()
        End Sub

    End Class

End Class
End Namespace
