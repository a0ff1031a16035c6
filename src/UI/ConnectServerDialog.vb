' A dialog that asks for a server's host name or IP address and port, or offers replies received
' through AD as a pick list. The constructor lays out the controls and then calls
' AD.PerformSearch. Each reply reaches AD_ResponseReceived, which turns it into a label "name
' (address:port) - device" and adds it to lvAD on the UI thread. Selecting a label parses it back
' into the host and port fields. OK is accepted only when OnValidate can resolve the host through
' DNS, after which the caller reads IFaceIP and Port.
Imports System
Imports System.Windows
Imports System.Windows.Forms

Namespace UI
    <System.Runtime.InteropServices.ComVisible(False)> _
    Partial Friend NotInheritable Class ConnectServerDialog : Inherits DialogBase

        ' Andere
        Private WithEvents AD As New Network.AutoDiscovery(3775)

        Friend Sub New()

            Image = Helper.GetImage("Connect_with_Server_128.png")
            Text = App.L("ConnectServerDialog.Title")
            Help = String.Format(App.L("ConnectServerDialog.Message"), "ENV Tool")
            OkText = App.L("ConnectServerDialog.Connect")
            OkOnly = True

            'GroupBox-Controls zuweisen
            grpAD.Controls.Add(lvAD)

            'Form-Controls zuweisen
            Controls.AddRange(New Control() { _
                lblHostOrIP, _
                txtHostOrIP, _
                lblPortText, _
                nudPort, _
                grpAD})

            'Form-Controls verteilen
            lblHostOrIP.AutoSize = True
            ' The label sits 2 below the text box's top (OPadY) so that it lines up with the text
            ' box beside it; lblPortText uses the same offset.
            lblHostOrIP.Location = New Point(Helper.OPadX, Helper.OPadY + 2)
            lblHostOrIP.Text = App.L("ConnectServerDialog.HostOrIP")

            ' The text box starts DefaultLabelWidth (scaled) from the left, which leaves that
            ' column for the labels. Its width and height are copied to nudPort below.
            txtHostOrIP.Bounds = New Rectangle( _
                CInt(DefaultLabelWidth * Helper.MulX), Helper.OPadY, _
                CInt(DefaultControlWidth * Helper.MulX), CInt(21 * Helper.MulY))

            lblPortText.AutoSize = True
            lblPortText.Location = New Point(Helper.OPadX, txtHostOrIP.Bottom + Helper.IPadY + 2)
            lblPortText.Text = App.L("ConnectServerDialog.Port")

            nudPort.Bounds = New Rectangle( _
                txtHostOrIP.Left, _
                txtHostOrIP.Bottom + Helper.IPadY, _
                txtHostOrIP.Width, _
                txtHostOrIP.Height)
            ' The range 1 to 65535 is the same range AD_ResponseReceived accepts, so a port taken
            ' from a list entry always fits. The default equals the number passed to AD's
            ' constructor.
            nudPort.Maximum = UInt16.MaxValue
            nudPort.Minimum = 1
            nudPort.Value = 3775

            ' The group spans from the left margin to the text box's right edge. Its height of 100
            ' is not scaled.
            grpAD.Bounds = New Rectangle(Helper.OPadX, nudPort.Bottom + Helper.IPadY, txtHostOrIP.Right - Helper.OPadX, 100)
            grpAD.Text = String.Format(App.L("ConnectServerDialog.AutoDiscovery"), "ENV Tool")

            lvAD.View = View.List
            ' The list fills the group's client area, inset by IPadX at the sides and IPadY at the
            ' bottom. Its top is 20 (scaled), which leaves room for the group caption.
            lvAD.Bounds = Rectangle.FromLTRB(Helper.IPadX, _
                                             CInt(20 * Helper.MulY), _
                                             grpAD.ClientRectangle.Width - Helper.IPadX, _
                                             grpAD.ClientRectangle.Height - Helper.IPadY)
            lvAD.MultiSelect = False

            ApplyLayout()
            ' The search starts only after the list is laid out, so replies have somewhere to go,
            ' and the handle exists, so they reach this thread. The request payload is empty.
            CreateHandle()
            AD.PerformSearch(New Byte() {})

        End Sub

        ''' <summary>
        ''' Selects the whole number so that typing replaces it. For example, 3775 gives a selection
        ''' of length 4.
        ''' </summary>
        Private Sub nudPort_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles nudPort.GotFocus

            nudPort.Select(0, nudPort.Value.ToString(App.ICul).Length)

        End Sub

        ''' <summary>
        ''' Only success matters and the resolved addresses are discarded. Any exception from the
        ''' lookup shows the error, puts the cursor back in the text box with its text selected, and
        ''' keeps the dialog open by returning False.
        ''' </summary>
        Protected Overrides Function OnValidate() As Boolean

            Try
                System.Net.Dns.GetHostAddresses(txtHostOrIP.Text)
                Return True

            Catch
                MsgBox(App.L("ConnectServerDialog.HostError"), MsgBoxStyle.Critical)
                txtHostOrIP.Focus()
                txtHostOrIP.SelectAll()
                Return False
            End Try

        End Function

        Friend ReadOnly Property IFaceIP() As String
            Get
                Return txtHostOrIP.Text.Trim()
            End Get
        End Property

        ''' <summary>
        ''' Always within 1 to 65535, because nudPort's range enforces it.
        ''' </summary>
        Friend ReadOnly Property Port() As Integer
            Get
                Return CInt(nudPort.Value)
            End Get
        End Property

        ''' <summary>
        ''' The reply is read as an Int32 port followed by two length-prefixed ASCII strings (the
        ''' server's machine name, then its device). A shorter reply makes the reads throw. A port
        ''' outside 1 to 65535 can't be connected to, so that reply is not listed.
        ''' </summary>
        Private Sub AD_ResponseReceived(ByVal sender As Object, _
                                        ByVal e As Network.ResponseEventArgs) Handles AD.ResponseReceived

            Dim label As String
            Dim respPort As Integer
            Dim respName As String
            Dim respDevice As String

            Using ms As New IO.MemoryStream
                ms.Write(e.Data, 0, e.Data.Length)
                ' The position is rewound so that the reader starts at the first byte just
                ' written.
                ms.Position = 0

                Using reader As New IO.BinaryReader(ms, System.Text.Encoding.ASCII)
                    respPort = reader.ReadInt32
                    respName = reader.ReadString
                    respDevice = reader.ReadString
                End Using
            End Using
            If respPort < 1 OrElse respPort > UInt16.MaxValue Then Return

            ' For example, name "lab", source a.b.c.d and port 3775 give "lab (a.b.c.d:3775) -
            ' meter". lvAD_SelectedIndexChanged depends on exactly this shape.
            label = respName _
                & " (" & e.Source.Address.ToString _
                & ":" & respPort.ToString(App.ICul) & ")" _
                & " - " & respDevice
            ' The reply may be raised on another thread. Invoke waits until the UI thread has
            ' added the entry.
            If Me.InvokeRequired Then
                Me.Invoke(New AddADEntryDelegate(AddressOf AddADEntry), New Object() {label})
            Else
                AddADEntry(label)
            End If

        End Sub

        Private Delegate Sub AddADEntryDelegate(ByVal Label As String)
        Private Sub AddADEntry(ByVal Label As String)

            lvAD.Items.Add(Label)

        End Sub

        Private Sub lvAD_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvAD.SelectedIndexChanged

            If lvAD.SelectedIndices.Count = 1 Then
                Dim Text As String = lvAD.SelectedItems(0).Text
                ' "name (address:port) - device": the name may hold parentheses, the address colons.
                Dim EndpointEnd As Integer = Text.LastIndexOf(") - ")
                ' The search runs backwards from EndpointEnd, and +2 skips " (". For "lab (x)
                ' (a.b.c.d:3775) - meter" this yields the endpoint "a.b.c.d:3775".
                Dim EndpointStart As Integer = Text.LastIndexOf(" (", EndpointEnd) + 2
                Dim Endpoint As String = Text.Substring(EndpointStart, EndpointEnd - EndpointStart)

                ' The last colon separates the port, so "::1:3775" gives the host "::1".
                txtHostOrIP.Text = Endpoint.Substring(0, Endpoint.LastIndexOf(":"))
                ' Listed entries only carry ports from 1 to 65535, so this value stays within
                ' nudPort's range.
                nudPort.Value = CInt(Endpoint.Substring(Endpoint.LastIndexOf(":") + 1))
            End If

        End Sub

    End Class
End Namespace
