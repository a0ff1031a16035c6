Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Namespace USB
'''<summary>
'''Provides data for the InputReceived event of the HidDevice class.
'''<seealso cref="HidDevice.InputReceived"/>
'''</summary>
<ComVisible(False)>
 Friend NotInheritable Class DataEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' This field holds the same array the caller passed in. ReadOnly fixes only the reference, not
    ''' the bytes in the array.
    ''' </summary>
    Friend ReadOnly Data As Byte()
    Friend Sub New(Data As Byte())
        Me.Data = Data
    End Sub
End Class
End Namespace
