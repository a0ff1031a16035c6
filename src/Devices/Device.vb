Namespace Devices

''' <summary>
''' Group keys of the device list (DeviceDialog).
''' </summary>
Friend Enum DeviceType
    Unknown
    HandDMM
    TableDMM
    Environment
End Enum

''' <summary>
''' The ways a device can be reached.
''' </summary>
<Flags>
Friend Enum ConnectionType
    UsbHid = 1
    Serial = 2
    UdpNetwork = 4
    Simulator = 8
End Enum

''' <summary>
''' An instrument and one reading of it. Every device type derives from this class directly and
''' has a public constructor taking Byte(): an empty array gives the device without a reading (the
''' device list, App.Device), any other array is parsed as one frame and throws when it is not one.
''' RawData gives the frame back, so a copy on another machine can rebuild the reading.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend MustInherit Class Device

    Friend Primary As Core.DataStore.DataEntry
    Friend Secondary As Core.DataStore.DataEntry
    ''' <summary>
    ''' The battery is low.
    ''' </summary>
    Friend Batt As Boolean
    ''' <summary>
    ''' The driver's folder or file relative to the working directory, set by ApplyInfo; Nothing
    ''' when the device needs none.
    ''' </summary>
    Friend Driver As String

    Private ReadOnly _RawData As Byte()

    Protected Sub New(ByVal Data As Byte())
        _RawData = If(Data, New Byte() {})
    End Sub

    ''' <summary>
    ''' The type name with spaces for underscores.
    ''' </summary>
    Friend ReadOnly Property Model() As String
        Get
            Return Me.GetType.Name.Replace("_"c, " "c)
        End Get
    End Property

    Friend MustOverride ReadOnly Property Type() As DeviceType
    Friend MustOverride ReadOnly Property Chipset() As String
    Friend MustOverride ReadOnly Property Connection() As ConnectionType

    ''' <summary>
    ''' The serial settings that follow "PORT," in a serial connection string: baud rate, parity,
    ''' data bits and stop bits, such as "9600,N,8,1".
    ''' </summary>
    Friend Overridable ReadOnly Property ComSettings() As String
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' The suggested LAN settings, "UDP://address:port".
    ''' </summary>
    Friend Overridable ReadOnly Property LanSettings() As String
        Get
            Return String.Empty
        End Get
    End Property

    Friend ReadOnly Property RawData() As Byte()
        Get
            Return _RawData
        End Get
    End Property

    ''' <summary>
    ''' Sets Driver.
    ''' </summary>
    Friend Overridable Sub ApplyInfo()
    End Sub

    ''' <summary>
    ''' Fills the remote control menu with what the device can be told to do; a device that takes no
    ''' commands leaves it empty.
    ''' </summary>
    Friend Overridable Sub CreateRemoteControlMenu(ByVal Menu As MenuItem)
        Menu.MenuItems.Clear()
    End Sub

End Class
End Namespace
