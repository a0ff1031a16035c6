' Reports device data that could not be interpreted, with the error message, device name and raw
' data in a read-only fixed-width text box. ShowAsync hands the three values to a thread-pool
' thread in an object array, and the worker unpacks them in that same order and shows the dialog
' modally there, so the caller is not blocked.
Namespace UI
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class UnknownDataDialog
        Inherits DialogBase

        Private lblDetails As New Label
        Private txtDetails As New TextBox

        Friend Shared Sub ShowAsync(ByVal ex As Exception, ByVal DeviceName As String, ByVal Data As String)
            Threading.ThreadPool.QueueUserWorkItem(AddressOf ShowAsyncWorker, New Object() {ex, DeviceName, Data})
        End Sub

        Friend Shared Sub ShowAsyncWorker(ByVal State As Object)
            Dim Arr As Object() = DirectCast(State, Object())
            Dim ex As Exception = DirectCast(Arr(0), Exception)
            Dim DeviceName As String = DirectCast(Arr(1), String)
            Dim Data As String = DirectCast(Arr(2), String)
            Using d As New UnknownDataDialog
                ' Underscores in the device name become spaces; a blank line separates the header
                ' lines from the raw data.
                d.Data = ex.InnerException.Message & vbCrLf & "Device: " & DeviceName.Replace("_"c, " "c) & vbCrLf & vbCrLf & Data
                d.ShowDialog()
            End Using
        End Sub

        Friend Sub New()
            Image = GetImage("Warning_128.png")
            Text = L("MainForm.Warning.UnknownDataTitle")
            Help = L("MainForm.Warning.UnknownDataMessage")
            OkOnly = True

            Controls.AddRange(New Control() {lblDetails, txtDetails})

            lblDetails.AutoSize = True
            lblDetails.Text = L("MainForm.Warning.UnknownDataDetails")
            lblDetails.Location = New Point(OPadX, OPadX + 2)
            txtDetails.ReadOnly = True
            txtDetails.Multiline = True
            txtDetails.Bounds = New Rectangle(OPadX, lblDetails.Bottom + IPadY, CInt(DefaultControlWidth * MulX), CInt(200 * MulY))
            txtDetails.Font = SmallFixedFont
            ApplyLayout()
            ' ApplyLayout has sized the form by then, so the text box is widened to the client
            ' width minus padding on both sides.
            txtDetails.Bounds = New Rectangle(OPadX, lblDetails.Bottom + IPadY, ClientSize.Width - 2 * OPadX, CInt(200 * MulY))
        End Sub

        Friend WriteOnly Property Data() As String
            Set(ByVal value As String)
                txtDetails.Text = value
            End Set
        End Property
    End Class
End Namespace
