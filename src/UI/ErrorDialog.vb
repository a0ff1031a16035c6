' Shows an exception chain to the user, collects optional name, e-mail and feedback text, and
' OnValidate posts them with system information to a web form. The constructor builds the whole
' layout in code, stacking each control below the one before it. It also fills the read-only
' details box once with a display version of the exception text. OnValidate builds a second,
' fuller version of the same text for the report, keeping framework stack frames that the display
' version drops. Both versions come from CreateExceptionMessage, which walks the inner-exception
' chain and passes each stack trace through CleanUpStackTrace.
Namespace UI

    ''' <summary>
    ''' Dialog to report an application error to TelviZa servers
    ''' </summary>
    ''' <remarks>
    ''' Has no designer file, we define the layout in the constructor only
    ''' </remarks>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class ErrorDialog
        Inherits DialogBase

        'Controls
        Private lblDetails As New Label
        Private txtDetails As New TextBox
        Private lblPrivateDataHeader As New Label
        Private lblUser As New Label
        Private txtUser As New TextBox
        Private lblEmail As New Label
        Private txtEmail As New TextBox
        Private lblFeedback As New Label
        Private txtFeedback As New TextBox

        ''' <summary>
        ''' The exception being reported. It is kept because OnValidate formats it again for the
        ''' report after the constructor has formatted it for display.
        ''' </summary>
        Private ReadOnly ex As Exception

        'Constructor
        Friend Sub New(ByVal ex As Exception)
            Me.ex = ex

            'Dialog properties
            Me.Image = Helper.GetImage("Error_128.png")
            Me.Text = App.L("ErrorDialog.Title")
            Me.Help = App.L("ErrorDialog.Message")
            Me.OkText = App.L("ErrorDialog.Send")

            'Dialog layout
            Me.Controls.AddRange(New Control() _
            {lblDetails, txtDetails,
            lblPrivateDataHeader, lblUser, txtUser, lblEmail, txtEmail,
            lblFeedback, txtFeedback})

            ' Every Top below is taken from the Bottom of the control above it, so these blocks
            ' must stay in top-to-bottom order.
            lblDetails.AutoSize = True
            lblDetails.Location = New Point(Helper.OPadX, Helper.OPadY)
            lblDetails.Text = App.L("ErrorDialog.ErrorDetails")

            txtDetails.Multiline = True
            txtDetails.Bounds = New Rectangle( _
                Helper.OPadX, _
                lblDetails.Bottom + Helper.IPadY, _
                350 - Helper.IPadY, _
                CInt(100 * Helper.MulX))
            txtDetails.ReadOnly = True
            txtDetails.ScrollBars = ScrollBars.Vertical

            lblPrivateDataHeader.AutoSize = True
            lblPrivateDataHeader.Location = New Point(Helper.OPadX, txtDetails.Bottom + Helper.IPadY)
            lblPrivateDataHeader.Text = App.L("ErrorDialog.PrivateDataHeader")

            lblUser.AutoSize = True
            lblUser.Location = New Point(Helper.OPadX, lblPrivateDataHeader.Bottom + Helper.IPadY + 2)
            lblUser.Text = App.L("ErrorDialog.YourName")
            txtUser.Bounds = New Rectangle( _
                CInt(DefaultLabelWidth * Helper.MulX) + Helper.IPadX, _
                lblUser.Top, _
                CInt(DefaultControlWidth * Helper.MulX), _
                lblUser.Height)

            lblEmail.AutoSize = True
            lblEmail.Location = New Point(Helper.OPadX, txtUser.Bottom + Helper.IPadY + 2)
            lblEmail.Text = App.L("ErrorDialog.YourEmail")
            txtEmail.Bounds = New Rectangle( _
                CInt(DefaultLabelWidth * Helper.MulX) + Helper.IPadX, _
                lblEmail.Top, _
                CInt(DefaultControlWidth * Helper.MulX), _
                lblEmail.Height)

            lblFeedback.AutoSize = True
            lblFeedback.Location = New Point(Helper.OPadX, txtEmail.Bottom + Helper.IPadY)
            lblFeedback.Text = App.L("ErrorDialog.FeedbackHeader")

            txtFeedback.Multiline = True
            txtFeedback.Bounds = New Rectangle( _
                Helper.OPadX, _
                lblFeedback.Bottom + Helper.IPadY, _
                350 - Helper.IPadY, _
                CInt(100 * Helper.MulX))
            txtFeedback.AcceptsReturn = True

            'Populate
            txtDetails.Text = CreateExceptionMessage(ex, True)

            'Finish
            ApplyLayout()
        End Sub

        'Focus
        Private Sub ErrorDialog_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
            ' Focus is set on Shown rather than in the constructor because a control can take
            ' focus only once the form is visible; this lets the user start typing feedback at
            ' once.
            txtFeedback.Focus()
        End Sub

        ''' <summary>
        ''' Sends the error report to the TelviZa web server
        ''' </summary>
        ''' <returns>True if the report was successful</returns>
        Protected Overrides Function OnValidate() As Boolean

            'Init
            Dim d = TelviZa.Core.Online.GetSystemInfoCollection()
            ' Each key is padded to ten characters. Name and e-mail are trimmed and may be empty,
            ' since nothing here requires them.
            d.Add("Name      ", txtUser.Text.Trim())
            d.Add("EMail     ", txtEmail.Text.Trim())
            d.Add("Feedback  ", txtFeedback.Text.Trim())
            ' The leading line break puts the multi-line exception text on its own line after its
            ' key.
            d.Add("Exception ", App.CrLf + CreateExceptionMessage(ex, False))

            Try
                'Send
                Dim r As String = TelviZa.Core.Online.SendForm(d, New Uri("https://reports.example/BugReport.ashx"))
                ' A reply that does not start with 200 OK, compared case-insensitively, is turned
                ' into an exception. This sends a rejected report and a network error down the
                ' single failure path below.
                If Not r.StartsWith("200 OK", StringComparison.OrdinalIgnoreCase) Then
                    Throw New Exception(r)
                End If

                'Success
                MsgBox(App.L("ErrorDialog.Success"), MsgBoxStyle.Information)
                Return True

            Catch ex As Exception
                'Failure
                MsgBox(String.Format(App.L("ErrorDialog.Failure"), ex.ToString()), MsgBoxStyle.Critical)
                Return False
            End Try

        End Function

        'Creates an exception message including inner exceptions
        Private Shared Function CreateExceptionMessage(ByVal ex As Exception, ByVal RemoveDotNet As Boolean) As String
            Dim m As String = String.Empty

            Dim Current As Exception
            Dim Spaces As Integer = 0
            Current = ex
            While Current IsNot Nothing
                'Write exception information
                m += New String(" "c, Spaces) + "► " + Current.GetType().ToString().Replace("+"c, "."c) + " - " + Current.Message + App.CrLf
                ' An exception with no stack trace, such as one that was never thrown, adds only
                ' its header line.
                If Not String.IsNullOrEmpty(Current.StackTrace) Then
                    ' Only the first line of the trace gets the indent plus two spaces; later
                    ' lines keep the indentation the runtime gave them.
                    m += New String(" "c, Spaces) + "  " + CleanUpStackTrace(Current.StackTrace, RemoveDotNet)
                End If

                Spaces += 4
                Current = Current.InnerException
            End While

            Return m
        End Function

        'Removes unnessessary information from the stack trace
        Private Shared Function CleanUpStackTrace(ByVal Trace As String, ByVal RemoveDotNet As Boolean) As String

            'Remove private paths
            Dim result As String = Trace
            ' The path is cut from one character before the last colon ahead of the marker to the
            ' end of the 17-character "TelviZa Software". For "at X in C:\Dev\TelviZa
            ' Software\a.vb" this removes "C:\Dev\TelviZa Software".
            Dim i As Integer = Trace.IndexOf("TelviZa Software")
            ' Without the marker the trace is left unchanged. Replace removes every occurrence of
            ' the cut text, so all frames from the same folder lose the prefix, not just the first
            ' one.
            If i >= 0 Then
                Dim i2 As Integer = Trace.Substring(0, i).LastIndexOf(":"c) - 1
                ' i2 is negative when no colon comes before the marker, and then nothing is cut.
                If i2 >= 0 Then result = Trace.Replace(Trace.Substring(i2, i + 17 - i2), String.Empty)
            End If

            'Remove .NET lines
            If RemoveDotNet = True Then
                ' Splitting on both CR and LF with empty entries removed stops CRLF pairs from
                ' leaving blank lines. The rebuilt text ends with a line break after the last kept
                ' line.
                Dim l As String() = result.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                result = String.Empty
                For t As Integer = 0 To l.Length - 1
                    ' Framework lines are skipped; the application frames after them are kept.
                    If l(t).Contains(" System.") Then Continue For
                    result += l(t) + Environment.NewLine
                Next

            End If

            ' With RemoveDotNet False only the path removal applies, and the original line breaks
            ' are untouched.
            Return result

        End Function

    End Class

End Namespace
