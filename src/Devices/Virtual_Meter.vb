Namespace Devices

''' <summary>
''' A meter that exists only in the program: Connection.Simulator plays it, so the tool can be tried
''' without an instrument.
''' </summary>
''' <remarks>
''' Its frame is the reading in volts, a Double of 8 bytes (BitConverter's order).
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class Virtual_Meter : Inherits Device

    Friend Const FrameLength As Integer = 8

    Public Sub New(ByVal Data As Byte())
        MyBase.New(Data)
        If Data Is Nothing OrElse Data.Length = 0 Then Return
        If Data.Length <> FrameLength Then Throw New IO.InvalidDataException("Not a Virtual Meter frame: wrong length.")
        Primary.DateTime = Date.Now
        Primary.Value = BitConverter.ToDouble(Data, 0)
        Primary.UnitValue = Primary.Value
        Primary.Range = ""
        Primary.Unit = "V"
    End Sub

    Friend Shared Function CreateFrame(ByVal Volts As Double) As Byte()
        Return BitConverter.GetBytes(Volts)
    End Function

    Friend Overrides ReadOnly Property Type() As DeviceType
        Get
            Return DeviceType.HandDMM
        End Get
    End Property

    Friend Overrides ReadOnly Property Chipset() As String
        Get
            Return "-"
        End Get
    End Property

    Friend Overrides ReadOnly Property Connection() As ConnectionType
        Get
            Return ConnectionType.Simulator
        End Get
    End Property

End Class
End Namespace
