' Collects an optional name and e-mail plus required feedback text, and posts them with system
' information to a web form. The constructor builds the whole layout in code, stacking each
' control below the one before it. OnValidate checks the feedback box, sends the form and reports
' the outcome in a message box. The form fields and the reply check follow the same pattern as
' ErrorDialog, without the exception entry.
Namespace UI

    ''' <summary>
    ''' Dialog to gather feedback information and send it to TelviZa
    ''' </summary>
    ''' <remarks>
    ''' Has no designer file, we define the layout in the constructor only
    ''' </remarks>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class FeedbackDialog
        Inherits DialogBase

        'Controls
        Private lblPrivateDataHeader As New Label
        Private lblUser As New Label
        Private txtUser As New TextBox
        Private lblEmail As New Label
        Private txtEmail As New TextBox
        Private lblFeedback As New Label
        Private txtFeedback As New TextBox

        'Constructor
        Friend Sub New()
            MyBase.New()

            'Dialog properties
            Me.Image = Helper.GetImage("Feedback_128.png")
            Me.Text = App.L("FeedbackDialog.Title")
            Me.Help = App.L("FeedbackDialog.Message")
            Me.OkText = App.L("FeedbackDialog.Send")

            'Dialog layout
            Me.Controls.AddRange(New Control() _
                {lblPrivateDataHeader, lblUser, txtUser, lblEmail, txtEmail, lblFeedback, txtFeedback})

            lblPrivateDataHeader.AutoSize = True
            lblPrivateDataHeader.Location = New Point(Helper.OPadX, Helper.OPadY)
            lblPrivateDataHeader.Text = App.L("FeedbackDialog.PrivateDataHeader")

            lblUser.AutoSize = True
            lblUser.Location = New Point(Helper.OPadX, lblPrivateDataHeader.Bottom + Helper.IPadY + 2)
            lblUser.Text = App.L("FeedbackDialog.YourName")
            ' The input box starts after the scaled label column plus inner padding. It copies the
            ' label's top and height, so the label and the box share one row.
            txtUser.Bounds = New Rectangle( _
                CInt(DefaultLabelWidth * Helper.MulX) + Helper.IPadX, _
                lblUser.Top, _
                CInt(DefaultControlWidth * Helper.MulX), _
                lblUser.Height)

            lblEmail.AutoSize = True
            lblEmail.Location = New Point(Helper.OPadX, txtUser.Bottom + Helper.IPadY + 2)
            lblEmail.Text = App.L("FeedbackDialog.YourEmail")
            txtEmail.Bounds = New Rectangle( _
                CInt(DefaultLabelWidth * Helper.MulX) + Helper.IPadX, _
                lblEmail.Top, _
                CInt(DefaultControlWidth * Helper.MulX), _
                lblEmail.Height)

            lblFeedback.AutoSize = True
            lblFeedback.Location = New Point(Helper.OPadX, txtEmail.Bottom + Helper.IPadY)
            lblFeedback.Text = App.L("FeedbackDialog.FeedbackHeader")

            txtFeedback.Multiline = True
            ' Unlike the other boxes, this one is scaled in both directions: its width by MulX and
            ' its height by MulY.
            txtFeedback.Bounds = New Rectangle( _
                Helper.OPadX, _
                lblFeedback.Bottom + Helper.IPadY, _
                CInt(350 * Helper.MulX) - Helper.IPadY, _
                CInt(100 * Helper.MulY))
            txtFeedback.AcceptsReturn = True

            'Finish
            ApplyLayout()
        End Sub

        ''' <summary>
        ''' Sends the feedback to the TelviZa web server
        ''' </summary>
        ''' <returns>True if the feedback was successfully sent</returns>
        Protected Overrides Function OnValidate() As Boolean

            'Check data
            If String.IsNullOrEmpty(txtFeedback.Text.Trim()) Then
                MsgBox(App.L("FeedbackDialog.NoData"), MsgBoxStyle.Exclamation)
                Return False
            End If

            Dim d = TelviZa.Core.Online.GetSystemInfoCollection()
            ' Keys are padded to ten characters each. Name and e-mail are trimmed and may be
            ' empty.
            d.Add("Name      ", txtUser.Text.Trim())
            d.Add("EMail     ", txtEmail.Text.Trim())
            d.Add("Feedback  ", txtFeedback.Text.Trim())

            Try
                'Send
                Dim r As String = TelviZa.Core.Online.SendForm(d, New Uri("https://reports.example/Feedback.ashx"))
                ' A reply must begin with 200 OK, compared case-insensitively. Any other reply
                ' becomes the exception message shown in the failure box.
                If Not r.StartsWith("200 OK", StringComparison.OrdinalIgnoreCase) Then
                    Throw New Exception(r)
                End If

                'Success
                MsgBox(App.L("FeedbackDialog.Success"), MsgBoxStyle.Information)
                Return True

            Catch ex As Exception
                'Failure
                MsgBox(String.Format(App.L("FeedbackDialog.Failure"), ex.ToString()), MsgBoxStyle.Critical)
                Return False
            End Try

        End Function

    End Class

End Namespace
