' Defines the HID error exception; GenerateWithWinError adds the last Win32 error code to a
' message.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Namespace USB
<ComVisible(False)>
<Serializable>
Friend Class HidException
    Inherits ApplicationException

#Region " Constructors "
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Friend Sub New(message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Must be called right after the failing native call so the error is not overwritten. An error
    ''' of 5 gives "Msg: &lt;message&gt; WinEr: 00000005", formatted with App.ICul.
    ''' </summary>
    Friend Shared Function GenerateWithWinError(message As String) As HidException
        Return New HidException("Msg: " & message & " WinEr: " & Marshal.GetLastWin32Error().ToString("X8", App.ICul))
    End Function
#End Region

#Region " Methods "
#End Region

#Region " Properties "
#End Region

End Class
End Namespace
