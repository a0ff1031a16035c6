Imports System.Runtime.InteropServices

''' <summary>
''' Calls into user32 and kernel32. Those exist only under Windows; the calls that MainForm makes on
''' every run (scroll position, standby) have a managed path under Mono. The serial calls exist only
''' under Mono.
''' </summary>
Friend NotInheritable Class NativeMethods

    Private Sub New()
    End Sub

    <DllImport("user32.dll")>
    Friend Shared Function GetActiveWindow() As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto)>
    Friend Shared Function GetVersionEx(ByRef VersionInfo As NativeTypes.OSVersionInfoEX) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Friend Shared Function GetProductInfo(ByVal OSMajorVersion As Integer, ByVal OSMinorVersion As Integer, ByVal SpMajorVersion As Integer, ByVal SpMinorVersion As Integer, ByRef ReturnedProductType As OS.Editions) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetScrollRange")>
    Private Shared Function NativeGetScrollRange(ByVal hWnd As IntPtr, ByVal nBar As NativeTypes.ScrollBar, ByRef lpMinPos As Integer, ByRef lpMaxPos As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetScrollPos")>
    Private Shared Function NativeGetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As NativeTypes.ScrollBar) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetThreadExecutionState")>
    Private Shared Function NativeSetThreadExecutionState(ByVal esFlags As NativeTypes.Execution_State) As NativeTypes.Execution_State
    End Function

    ' Mono's serial helper, the calls its own SerialPort makes (Mono only).
    <DllImport("MonoPosixHelper", SetLastError:=True)>
    Friend Shared Function open_serial(ByVal PortName As String) As Integer
    End Function

    <DllImport("MonoPosixHelper", SetLastError:=True)>
    Friend Shared Function set_attributes(ByVal Fd As Integer, ByVal BaudRate As Integer, ByVal Parity As IO.Ports.Parity, ByVal DataBits As Integer, ByVal StopBits As IO.Ports.StopBits, ByVal Handshake As IO.Ports.Handshake) As Boolean
    End Function

    <DllImport("MonoPosixHelper", SetLastError:=True)>
    Friend Shared Function poll_serial(ByVal Fd As Integer, ByRef [Error] As Integer, ByVal Timeout As Integer) As Integer
    End Function

    <DllImport("MonoPosixHelper", SetLastError:=True)>
    Friend Shared Function read_serial(ByVal Fd As Integer, ByVal Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer) As Integer
    End Function

    <DllImport("MonoPosixHelper", SetLastError:=True)>
    Friend Shared Function close_serial(ByVal Fd As Integer) As Integer
    End Function

    ''' <summary>
    ''' Under Mono the range of a ListView in details view is counted in rows, as Windows does: 0 to
    ''' the last row.
    ''' </summary>
    Friend Shared Function GetScrollRange(ByVal hWnd As IntPtr, ByVal nBar As NativeTypes.ScrollBar, ByRef lpMinPos As Integer, ByRef lpMaxPos As Integer) As Boolean
        If OS.Runtime = OS.Runtimes.DotNet Then Return NativeGetScrollRange(hWnd, nBar, lpMinPos, lpMaxPos)
        Dim List As ListView = TryCast(Control.FromHandle(hWnd), ListView)
        If List Is Nothing Then Return False
        lpMinPos = 0 : lpMaxPos = Math.Max(0, List.Items.Count - 1)
        Return True
    End Function

    ''' <summary>
    ''' Under Mono the position of a ListView is the index of its top row.
    ''' </summary>
    Friend Shared Function GetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As NativeTypes.ScrollBar) As Integer
        If OS.Runtime = OS.Runtimes.DotNet Then Return NativeGetScrollPos(hWnd, nBar)
        Dim List As ListView = TryCast(Control.FromHandle(hWnd), ListView)
        If List Is Nothing OrElse List.TopItem Is Nothing Then Return 0
        Return List.TopItem.Index
    End Function

    ''' <summary>
    ''' Mono has no standby control: there the call does nothing and returns None.
    ''' </summary>
    Friend Shared Function SetThreadExecutionState(ByVal esFlags As NativeTypes.Execution_State) As NativeTypes.Execution_State
        If OS.Runtime = OS.Runtimes.DotNet Then Return NativeSetThreadExecutionState(esFlags Or NativeTypes.Execution_State.Continuous)
        Return NativeTypes.Execution_State.None
    End Function

End Class

Friend NotInheritable Class NativeTypes

    Private Sub New()
    End Sub

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Friend Structure OSVersionInfoEX
        Friend OSVersionInfoSize As Integer
        Friend MajorVersion As Integer
        Friend MinorVersion As Integer
        Friend BuildNumber As Integer
        Friend PlatformId As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
        Friend CSDVersion As String
        Friend ServicePackMajor As Short
        Friend ServicePackMinor As Short
        Friend SuiteMask As SuiteMask
        Friend ProductType As ProductType
        Friend Reserved As Byte
    End Structure

    Friend Enum ProductType As Byte
        Workstation = 1
        Domain_Controller = 2
        Server = 3
    End Enum

    <Flags>
    Friend Enum SuiteMask As UShort
        Enterprise = &H2
        DataCenter = &H80
        Personal = &H200
        Blade = &H400
    End Enum

    Friend Enum ScrollBar As Integer
        Horizontal = 0
        Vertikal = 1
    End Enum

    <Flags>
    Friend Enum Execution_State As UInteger
        None = 0
        System_Required = &H1UI
        Continuous = &H80000000UI
    End Enum

End Class
