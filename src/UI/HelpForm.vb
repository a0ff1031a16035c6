' Shows the help document in a browser control: it picks the German or English compressed MHT
' resource by UI language, inflates it into a temp file, navigates to that file, and deletes it
' again when the form closes.
Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Forms

Namespace UI
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class HelpForm
        Inherits Form

        Private wbHelp As New WebBrowser
        ''' <summary>
        ''' GetTempFileName creates an empty .tmp file; appending .mht yields a second, not yet
        ''' existing path that the help is written to.
        ''' </summary>
        Private TempFile As String = Path.GetTempFileName & ".mht"

        Friend Sub New()
            Font = Helper.DefaultFont
            Icon = Helper.DefaultIcon
            Size = New System.Drawing.Size(CInt(700 * MulX), CInt(500 * MulY))
            Text = String.Format(L("HelpForm.Title"), "ENV Tool")
            BackColor = Color.White
            wbHelp.BackColor = Color.White
            wbHelp.Dock = DockStyle.Fill
            Controls.Add(wbHelp)

            Dim ResourceName As String
            Select Case L.Language
                Case "de"
                    ResourceName = NS & ".Help_DE.mht"
                Case Else
                    ResourceName = NS & ".Help_EN.mht"
            End Select

            Using DFS As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(ResourceName & ".df")
                If DFS Is Nothing Then Throw New DeveloperOutOfCoffeeException("Dafuq?! Can't locate my own contents 0.o")
                Using FS As New FileStream(TempFile, FileMode.Create, FileAccess.Write, FileShare.None, &H8000)
                    Using DS As New DeflateStream(DFS, CompressionMode.Decompress)
                        Dim Buffer(&H7FFF) As Byte
                        Dim Count As Integer

                        ' Copies in 32 KB chunks; Read returns 0 once the deflate stream is
                        ' exhausted.
                        Do
                            Count = DS.Read(Buffer, 0, Buffer.Length)
                            If Count <= 0 Then Exit Do
                            FS.Write(Buffer, 0, Count)
                        Loop
                    End Using
                End Using
            End Using

            ' Turns the Windows path into a file URL by switching backslashes to forward slashes.
            wbHelp.Navigate("file://" & TempFile.Replace("\"c, "/"c))
        End Sub

        Private Sub HelpForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
            Try
                ' Deletion errors, such as the browser still holding the file, are swallowed so
                ' closing is not interrupted; ChangeExtension with Nothing strips .mht to recover
                ' the .tmp name.
                File.Delete(TempFile)
                ' The empty file that the temp name was taken from.
                File.Delete(Path.ChangeExtension(TempFile, Nothing))
            Catch
            End Try
        End Sub
    End Class
End Namespace
