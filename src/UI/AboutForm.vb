Namespace UI
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class AboutForm
        Inherits Form

        Private Shared ReadOnly Header As Bitmap
        Private WithEvents pbHeader As New PictureBox
        Private lblHeader As New Label
        Private lblVersion As New Label
        Private lblCopyright As New Label
        Private lblMadeIn As New Label

        Shared Sub New()
            ' A GDI+ bitmap built from a stream needs that stream for its whole life, so the image
            ' is copied into a new Bitmap and the resource stream can then be closed.
            Using ms As IO.Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(NS & ".Header.png")
                If ms Is Nothing Then Throw New DeveloperOutOfCoffeeException("Dafuq?! Can't locate my own contents 0.o")
                Using tmp As New Bitmap(ms)
                    Header = New Bitmap(tmp)
                End Using
            End Using
            If Header Is Nothing Then Throw New DeveloperOutOfCoffeeException("Dafuq?! Can't locate my own contents 0.o")
        End Sub

        Friend Sub New()
            Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location)
            Dim v As Version = New Version(fvi.FileVersion)
            ' The file version's third part is used as the year and the fourth packs
            ' month*100+day, so a Revision of 1207 gives month 12, day 7; a part missing from the
            ' version string is -1 and makes this constructor throw.
            Dim d As Date = New Date(v.Build, v.Revision \ 100, v.Revision Mod 100)

            Font = Helper.DefaultFont
            FormBorderStyle = FormBorderStyle.FixedDialog
            Icon = Helper.DefaultIcon
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            Text = String.Format(ICul, L("AboutDialog.Title"), "TelviZa ENV Tool")

            pbHeader.Bounds = New Rectangle(0, 0, Header.Width, Header.Height)
            pbHeader.Image = Header
            pbHeader.SizeMode = PictureBoxSizeMode.CenterImage
            pbHeader.Cursor = Cursors.Hand

            lblHeader.AutoSize = True
            lblHeader.Text = "TelviZa ENV Tool"
            lblHeader.Font = BoldFont

            lblVersion.AutoSize = True
            lblVersion.Text = String.Format(SCul, L("AboutDialog.Version"), v.Major, v.Minor, d)

            lblCopyright.AutoSize = True
            lblCopyright.Text = fvi.LegalCopyright

            lblMadeIn.AutoSize = True
            lblMadeIn.Text = "Software: Made in Germany"

            Me.Controls.AddRange(New Control() {pbHeader, lblHeader, lblVersion, lblCopyright, lblMadeIn})

            ' Each label is placed below the previous control's Bottom, so the vertical order
            ' follows these assignments.
            lblHeader.Location = New Point(OPadX, pbHeader.Bottom + OPadY)
            lblVersion.Location = New Point(OPadX, lblHeader.Bottom + IPadY)
            lblCopyright.Location = New Point(OPadY, lblVersion.Bottom + OPadY + IPadY)
            lblMadeIn.Location = New Point(OPadY, lblCopyright.Bottom + IPadY + IPadY)

            SetFormSize(Me)
        End Sub

        Private Sub pbHeader_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pbHeader.Click
            Process.Start(L("Links.Homepage"))
        End Sub
    End Class
End Namespace
