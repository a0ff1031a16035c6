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
