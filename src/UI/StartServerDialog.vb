' Asks for the local address and TCP port to listen on. Loading the form fills the interface list
' with an all-interfaces entry followed by each IPv4 unicast address of every up, non-loopback,
' non-tunnel adapter, and shows the same addresses in a list with 192.168.* entries in bold. Every
' combo entry is the address, four spaces, then a label, which IFaceIP relies on to cut out the
' address.
Imports System.Collections.Generic
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Windows.Forms

Namespace UI

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class StartServerDialog
        Inherits DialogBase

        Private lblInterfaceText As New Label
        Private cbInterface As New ComboBox
        Private lblPortText As New Label
        Private WithEvents nudPort As New NumericUpDown
        Private grpIPs As New GroupBox
        Private WithEvents lvIPs As New ListView

        Friend Sub New()
            Image = GetImage("Start_Server_128.png")
            Text = L("StartServerDialog.Title")
            Help = L("StartServerDialog.Message")
            OkText = L("StartServerDialog.StartServer")
            OkOnly = True

            Controls.AddRange(New Control() {lblInterfaceText, cbInterface, lblPortText, nudPort, grpIPs})

            lblInterfaceText.AutoSize = True
            lblInterfaceText.Location = New Point(OPadX, OPadY + 2)
            lblInterfaceText.Text = L("StartServerDialog.Interface")
            cbInterface.Bounds = New Rectangle(CInt(DefaultLabelWidth * MulX), OPadY, CInt(DefaultControlWidth * MulX), CInt(21 * MulY))
            cbInterface.DropDownStyle = ComboBoxStyle.DropDownList

            lblPortText.AutoSize = True
            lblPortText.Location = New Point(OPadX, cbInterface.Bottom + IPadY + 2)
            lblPortText.Text = L("StartServerDialog.Port")
            nudPort.Bounds = New Rectangle(cbInterface.Left, cbInterface.Bottom + IPadY, cbInterface.Width, cbInterface.Height)
            nudPort.Maximum = 65535
            nudPort.Minimum = 1

            grpIPs.Bounds = New Rectangle(OPadX, nudPort.Bottom + IPadY, nudPort.Right - OPadX, 100)
            grpIPs.Text = String.Format(ICul, L("StartServerDialog.YourIPs"), Environment.MachineName)

            lvIPs.View = View.List
            ' The list sits inside the group box, starting 20 scaled pixels down to clear the
            ' group caption and inset by the inner padding.
            lvIPs.Bounds = Rectangle.FromLTRB(IPadX, CInt(20 * MulY), grpIPs.ClientRectangle.Width - IPadX, grpIPs.ClientRectangle.Height - IPadY)
            lvIPs.MultiSelect = False
            lvIPs.Sorting = SortOrder.Descending
            grpIPs.Controls.Add(lvIPs)

            ApplyLayout()
        End Sub

        Private Sub Me_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            cbInterface.Items.Clear()
            ' Index 0 stands for any interface; the address before the spaces is what IFaceIP
            ' returns for it.
            cbInterface.Items.Add("0.0.0.0    " & L("StartServerDialog.AnyInterface"))
            For Each NIC As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                If NIC.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                If NIC.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then Continue For
                If NIC.OperationalStatus <> OperationalStatus.Up Then Continue For
                If NIC.GetIPProperties.UnicastAddresses.Count = 0 Then Continue For

                For Each UIA As UnicastIPAddressInformation In NIC.GetIPProperties.UnicastAddresses
                    If UIA.Address.AddressFamily <> AddressFamily.InterNetwork Then Continue For
                    cbInterface.Items.Add(UIA.Address.ToString & "    " & NIC.Name)

                    ' The same address is added to the list, bold when it starts with 192.168.;
                    ' the list sorts item text in descending order.
                    If UIA.Address.ToString.StartsWith("192.168.") Then lvIPs.Items.Add(UIA.Address.ToString).Font = BoldFont Else lvIPs.Items.Add(UIA.Address.ToString)
                Next UIA
            Next NIC

            ' Selecting entry 0 guarantees IFaceIP has a selection once Load has run; the port
            ' then defaults to 3775.
            cbInterface.SelectedIndex = 0
            nudPort.Value = 3775
        End Sub

        Private Sub nudPort_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudPort.GotFocus
            ' Selects the digits of the current value so that typing replaces the port instead of
            ' appending to it.
            nudPort.Select(0, nudPort.Value.ToString(ICul).Length)
        End Sub

        Friend ReadOnly Property IFaceIP() As String
            Get
                Dim raw As String = cbInterface.SelectedItem.ToString
                Return raw.Substring(0, raw.IndexOf(" ", StringComparison.Ordinal))
            End Get
        End Property

        Friend ReadOnly Property Port() As Integer
            Get
                ' The control limits the value to 1..65535, so the conversion cannot overflow.
                Return CInt(nudPort.Value)
            End Get
        End Property
    End Class
End Namespace
