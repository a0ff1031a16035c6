Imports System.Net
Imports System.Net.Sockets

Namespace UI

    ''' <summary>
    ''' Dialog to configure LAN connections
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class NetworkDialog
        Inherits DialogBase

        'Controls
        Private lblIP As New Label
        Private WithEvents txtIP As New TextBox
        Private lblPort As New Label
        Private nudPort As New NumericUpDown

        'Fields
        Private Protocol As String = "UDP"

        'Constructor
        Friend Sub New()
            MyBase.New()

            'Dialog properties
            Me.Image = Helper.GetImage("Connect_128.png")
            Me.Text = App.L("ConnectLanDialog.Title")
            Me.Help = App.L("ConnectLanDialog.Message")

            'Dialog layout
            Me.Controls.AddRange(New Control() _
            {lblIP, txtIP, lblPort, nudPort})

            lblIP.AutoSize = True
            lblIP.Text = App.L("ConnectLanDialog.IP")
            lblIP.Location = New Point(Helper.OPadX, Helper.OPadY + 2)
            txtIP.Bounds = New Rectangle( _
                CInt(DefaultLabelWidth * Helper.MulX), Helper.OPadY, _
                CInt(DefaultControlWidth * Helper.MulX), CInt(21 * Helper.MulY))

            lblPort.AutoSize = True
            lblPort.Text = App.L("ConnectLanDialog.Port")
            lblPort.Location = New Point(Helper.OPadX, txtIP.Bottom + Helper.IPadY + 2)
            nudPort.Bounds = New Rectangle( _
                txtIP.Left, txtIP.Bottom + Helper.IPadY, _
                txtIP.Width, txtIP.Height)
            nudPort.DecimalPlaces = 0
            nudPort.Minimum = 0
            nudPort.Maximum = 65535

            'Finish
            ApplyLayout()
        End Sub

        'Validate IP
        Private Sub txtIP_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtIP.TextChanged

            'Validate via Regex
            Dim Ok As Boolean = False
            Dim a As IPAddress = Nothing
            ' An address passes only if App.IpTest finds a non-empty match, IPAddress parses the
            ' whole text, and the result is IPv4. An IPv6 address fails even when it parses.
            If (App.IpTest.Match(txtIP.Text).Length > 0) AndAlso _
                IPAddress.TryParse(txtIP.Text, a) AndAlso _
                (a.AddressFamily = AddressFamily.InterNetwork) Then Ok = True

            'Set UI
            If Ok Then
                txtIP.ForeColor = Me.ForeColor
            Else
                txtIP.ForeColor = Color.Red
            End If
            OkEnabled = Ok

        End Sub

        ''' <summary>
        ''' Gets or sets the current network settings
        ''' </summary>
        ''' <value>The current settings</value>
        ''' <returns>The current settings</returns>
        Friend Property Settings() As String
            Get
                Return Protocol + "://" + txtIP.Text + ":" + nudPort.Value.ToString()
            End Get
            Set(ByVal value As String)
                Protocol = value.Substring(0, value.IndexOf("://"))
                ' Assigning the address raises TextChanged, so the OK state is updated here as
                ' well.
                txtIP.Text = value.Substring(Protocol.Length + 3, value.LastIndexOf(":"c) - Protocol.Length - 3)
                ' The port starts after protocol + "://" + IP + ":". A port outside 0..65535
                ' throws in NumericUpDown.
                nudPort.Value = CDec(value.Substring(Protocol.Length + txtIP.Text.Length + 4))
            End Set
        End Property

    End Class

End Namespace
