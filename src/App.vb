Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the program and holds the state that every screen shares.
''' </summary>
Public Module App

    Friend Const NS As String = "TelviZa"
    Friend ReadOnly ICul As CultureInfo = CultureInfo.InvariantCulture
    Friend ReadOnly SCul As CultureInfo = CultureInfo.CurrentCulture
    Friend Const CrLf As String = vbCrLf
    ''' <summary>
    ''' A dotted IPv4 address: four groups of one to three digits.
    ''' </summary>
    Friend ReadOnly IpTest As New Regex("^\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}$")
    Friend ReadOnly L As New Localization

    ''' <summary>
    ''' The log. Never Nothing.
    ''' </summary>
    Friend Data As New Core.DataStore
    Friend Device As Devices.Device = New Devices.TelviZa_4960(New Byte() {})
    ''' <summary>
    ''' Nothing while not connected.
    ''' </summary>
    Friend Connection As Global.TelviZa.Connection.ConnectionBase
    Friend Server As Network.Server
    Friend LastFrame As Devices.Device
    Friend LastUnit As String

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, Sub(sender, e) ShowError(e.Exception)
        AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(sender, e) ShowError(TryCast(e.ExceptionObject, Exception))
        Application.Run(New UI.MainForm)
    End Sub

    Private Sub ShowError(ByVal ex As Exception)
        Using Dialog As New UI.ErrorDialog(ex)
            Dialog.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' False for NaN and both infinities.
    ''' </summary>
    Friend Function IsNumeric(ByVal Value As Double) As Boolean
        Return Not Double.IsNaN(Value) AndAlso Not Double.IsInfinity(Value)
    End Function

    ''' <summary>
    ''' Thrown where the program misses a part of itself, such as an embedded resource.
    ''' </summary>
    <Serializable>
    Friend Class DeveloperOutOfCoffeeException : Inherits Exception
        Friend Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

End Module
