' Provides the common frame of the settings dialogs: an optional image, a bold header, an italic
' help line, a white content panel and OK/Cancel buttons. Subclasses set Image, Text and Help, add
' their inputs through the Controls property (which returns the panel's collection), and then call
' ApplyLayout, which sizes panel, buttons and window around what they added. While open, the
' dialog listens to the connection's data event, turns each reading into a trend text and hands it
' to OnNewValue. Pressing OK runs OnValidate, then OnOk, and only then closes with
' DialogResult.OK.
Imports System.Drawing.Imaging
Imports TelviZa.Core

Namespace UI
<System.Runtime.InteropServices.ComVisible(False)> _
Friend MustInherit Class DialogBase : Inherits Form

    Protected Const DefaultLabelWidth% = 140
    Protected Const DefaultControlWidth% = 210

    Private pbImage As New PictureBox
    Private lblHeader As New Label
    Private lblHelp As New Label
    Private pnlContent As New Panel
    Private WithEvents btnOk As New Button
    Private btnCancel As New Button

    ''' <summary>
    ''' Previous primary reading, used only for the trend marker; it starts at 0, so the first
    ''' reading is compared with zero.
    ''' </summary>
    Private LastValue As Double

    ''' <summary>
    ''' Read by ApplyLayout: when True, Cancel is hidden and OK spans the width, so a subclass must
    ''' set it before that call.
    ''' </summary>
    Protected OkOnly As Boolean

    Friend Sub New()
        Font = Helper.DefaultFont
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Icon = Helper.DefaultIcon
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ' MyBase is needed because this class's Text is redirected to the header label; this sets
        ' the real window caption.
        MyBase.Text = "TelviZa ENV Tool"
        ' btnOk has no DialogResult of its own, so Enter goes through btnOk_Click and its
        ' validation, while Esc closes directly through Cancel's DialogResult.
        AcceptButton = btnOk
        CancelButton = btnCancel

        ' MyBase.Controls reaches the form's own collection, since the Controls property below
        ' returns the panel's.
        MyBase.Controls.AddRange(New Control() {pbImage, lblHeader, lblHelp, pnlContent, _
                                         btnOk, btnCancel})

        pbImage.Size = New Size( _
           CInt(64.0F * Helper.MulX), _
           CInt(64.0F * Helper.MulY))
        pbImage.SizeMode = PictureBoxSizeMode.Zoom

        lblHeader.Font = Helper.BoldFont
        lblHeader.AutoSize = True
        lblHeader.Text = "No text set :("
        lblHeader.Location = New Point(Helper.OPadX, Helper.OPadY)

        lblHelp.Font = Helper.ItalicFont
        lblHelp.AutoSize = True
        lblHelp.Text = "No help set :("
        lblHelp.Location = New Point(Helper.OPadX, lblHeader.Bottom + Helper.IPadY)

        pnlContent.BackColor = Color.White

        btnOk.Text = App.L("TriggerDialogs.Ok")
        btnCancel.DialogResult = Windows.Forms.DialogResult.Cancel
        btnCancel.Text = App.L("TriggerDialogs.Cancel")

        ' Matched by the RemoveHandler in FormClosed; both name the same method, so the delegates
        ' compare equal and the subscription ends with the dialog.
        If App.Connection IsNot Nothing Then AddHandler App.Connection.DataRecieved, AddressOf Connection_DataRecieved
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        ' A failed validation keeps the dialog open with nothing applied.
        If Not OnValidate() Then Return
        OnOk()
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Must run after all content controls are placed. Each call recomputes everything from the
    ''' current children and replaces the panel background.
    ''' </summary>
    Protected Sub ApplyLayout()
        pbImage.Visible = pbImage.Image IsNot Nothing

        ' With an image, the header and help move to its right; without one they keep the
        ' positions set in the constructor.
        If pbImage.Image IsNot Nothing Then
            pbImage.Location = New Point(Helper.OPadX, Helper.OPadY)
            lblHeader.Location = New Point(pbImage.Right + Helper.IPadX, Helper.OPadY)
            lblHelp.Location = New Point(pbImage.Right + Helper.IPadX, lblHeader.Bottom + Helper.IPadY)
        End If

        Dim x%, y%
        ' Finds the furthest right and bottom edges of the content. For example, a child ending at
        ' Right 350 and Bottom 70 gives a panel of 350 + OPadX by 70 + OPadY.
        For Each C As Control In pnlContent.Controls
            If C.Right > x Then x = C.Right
            If C.Bottom > y Then y = C.Bottom
        Next C

        ' The panel starts below whichever is lower, the help line or the image.
        pnlContent.Bounds = New Rectangle(0, _
                                          Math.Max(lblHelp.Bottom, If(pbImage.Image Is Nothing, 0, pbImage.Bottom)) + Helper.OPadY, _
                                          x + Helper.OPadX, y + Helper.OPadY)

        ClientSize = New Size(Math.Max(lblHelp.Right + Helper.OPadX, _
                                       pnlContent.Width), ClientSize.Height)
        ' Once the window width is fixed, the panel is stretched to the full width even if its
        ' content is narrower.
        pnlContent.Width = ClientSize.Width
        btnCancel.Visible = Not OkOnly
        If OkOnly Then
            btnOk.Bounds = New Rectangle(Helper.OPadX, pnlContent.Bottom + Helper.OPadY, _
                                         ClientSize.Width - Helper.OPadX * 2, Helper.OPadY * 2)
        Else
            ' Cancel is 100 logical pixels wide at the right edge, and OK is the same size, one
            ' gap to its left.
            btnCancel.Bounds = New Rectangle(ClientSize.Width - Helper.OPadX - CInt(100.0F * Helper.MulX), _
                                             pnlContent.Bottom + Helper.OPadY, _
                                             CInt(100.0F * Helper.MulX), CInt(24.0F * Helper.MulY))
            btnOk.Bounds = New Rectangle(btnCancel.Left - Helper.OPadX - CInt(100.0F * Helper.MulX), _
                                         btnCancel.Top, btnCancel.Width, btnCancel.Height)
        End If

        ClientSize = New Size(ClientSize.Width, If(OkOnly, btnOk.Bottom, btnCancel.Bottom) + Helper.OPadY)

        ' The panel background is its own color with a gray line on the top and bottom pixel rows
        ' as separators.
        Dim B As Bitmap = New Bitmap(pnlContent.Width, pnlContent.Height, PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(B)
            g.Clear(pnlContent.BackColor)
            g.DrawLine(Pens.Gray, 0, 0, pnlContent.Width, 0)
            g.DrawLine(Pens.Gray, 0, pnlContent.Height - 1, pnlContent.Width, pnlContent.Height - 1)
        End Using

        ' The background from an earlier call is disposed before the new bitmap replaces it.
        If pnlContent.BackgroundImage IsNot Nothing Then pnlContent.BackgroundImage.Dispose()

        pnlContent.BackgroundImage = B
    End Sub

    Private Sub DialogBase_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) _
       Handles MyBase.FormClosed
        If App.Connection IsNot Nothing Then RemoveHandler App.Connection.DataRecieved, AddressOf Connection_DataRecieved
    End Sub

    Private Sub Connection_DataRecieved(ByVal sender As Object, ByVal e As TelviZa.Connection.DataRecievedEventArgs)
        ' ValueText berechnen - das ist nämlich häufiger als die Raumtemperatur
        Dim ValueText = e.Data.Primary.UnitValue & " " & e.Data.Primary.Unit
        ' Trend marker against the last reading: for example, 3 after 5 gives " (v)", and 5 after
        ' 5 gives " (=)".
        If e.Data.Primary.UnitValue < LastValue Then
            ValueText &= " (v)"
        ElseIf e.Data.Primary.UnitValue > LastValue Then
            ValueText &= " (^)"
        Else
            ValueText &= " (=)"
        End If
        OnNewValue(ValueText)
        ' Stored after the call, so the next reading compares with this one.
        LastValue = e.Data.Primary.UnitValue
    End Sub

    ' Die "Events" zum überschreiben.
    Protected Overridable Sub OnNewValue(ByVal ValueText As String)
    End Sub

    Protected Overridable Function OnValidate() As Boolean
        Return True
    End Function

    Protected Overridable Sub OnOk()
    End Sub

    ' Der Rest.
    Protected Property Help() As String
        Get
            Return lblHelp.Text
        End Get
        Set(ByVal value As String)
            lblHelp.Text = value
        End Set
    End Property

    Protected Property Image() As Image
        Get
            Return pbImage.Image
        End Get
        Set(ByVal value As Image)
            pbImage.Image = value
        End Set
    End Property

    Protected Property OkText() As String
        Get
            Return btnOk.Text
        End Get
        Set(ByVal value As String)
            btnOk.Text = value
        End Set
    End Property

    Protected Property OkEnabled() As Boolean
        Get
            Return btnOk.Enabled
        End Get
        Set(ByVal value As Boolean)
            btnOk.Enabled = value
        End Set
    End Property

    Protected Property CancelText() As String
        Get
            Return btnCancel.Text
        End Get
        Set(ByVal value As String)
            btnCancel.Text = value
        End Set
    End Property

    Protected Property CancelEnabled() As Boolean
        Get
            Return btnCancel.Enabled
        End Get
        Set(ByVal value As Boolean)
            btnCancel.Enabled = value
        End Set
    End Property

    Protected ReadOnly Property Controls() As System.Windows.Forms.Control.ControlCollection
        Get
            Return pnlContent.Controls
        End Get
    End Property

    Public Overrides Property Text() As String
        Get
            ' Guards reads that happen before the field initializer has created the header label.
            Return If(lblHeader Is Nothing, "", lblHeader.Text)
        End Get
        Set(ByVal value As String)
            lblHeader.Text = value
        End Set
    End Property

End Class
End Namespace
