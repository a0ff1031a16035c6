' Edits an optional trigger: a drop-down picks the condition and a numeric box holds the
' threshold, while OnNewValue, an override of the base class, copies the text it receives into the
' current-value label. Drop-down index 0 means no trigger and disables the threshold box; indexes
' 1 to 4 map one-to-one to four trigger conditions in both the getter and the setter, so the
' translated list must keep that order.
Namespace UI
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class TriggerDialog
        Inherits DialogBase

        Private lblValue As New Label
        Private nudValue As New NumericUpDown
        Private lblCurrentText As New Label
        Private lblCurrent As New Label
        Private WithEvents cbType As New ComboBox

        Friend Sub New()
            Image = GetImage("Auto_128.png")
            Text = L("TriggerDialogs.TriggerTitle")
            Help = L("TriggerDialogs.TriggerMessage")

            Controls.AddRange(New Control() {lblValue, cbType, nudValue, lblCurrentText, lblCurrent})

            lblValue.AutoSize = True
            lblValue.Text = L("TriggerDialogs.Value")
            lblValue.Location = New Point(OPadX, OPadY + 2)
            cbType.Bounds = New Rectangle(CInt(DefaultLabelWidth * MulX), OPadY, CInt(DefaultControlWidth * MulX), CInt(21 * MulY))
            cbType.DropDownStyle = ComboBoxStyle.DropDownList
            ' The translated list is one entry per line; splitting on both CR and LF with empty
            ' entries removed keeps CRLF breaks from adding blank items.
            cbType.Items.AddRange(L("TriggerDialogs.TriggerValues").Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
            ' cbType is wired by WithEvents, so this selection raises SelectedIndexChanged and
            ' starts the dialog with the value box disabled.
            cbType.SelectedIndex = 0
            nudValue.Bounds = New Rectangle(cbType.Left, cbType.Bottom + IPadY, cbType.Width, cbType.Height)
            nudValue.DecimalPlaces = 6
            nudValue.TextAlign = HorizontalAlignment.Right
            ' The whole Decimal range is allowed, so no threshold is clipped by the control
            ' itself.
            nudValue.Minimum = Decimal.MinValue
            nudValue.Maximum = Decimal.MaxValue

            lblCurrentText.AutoSize = True
            lblCurrentText.Text = L("TriggerDialogs.Current")
            lblCurrentText.Location = New Point(OPadX, nudValue.Bottom + IPadY)
            lblCurrent.AutoSize = True
            lblCurrent.Text = L("TriggerDialogs.Unknown")
            lblCurrent.Location = New Point(cbType.Left, nudValue.Bottom + IPadY)

            ApplyLayout()
        End Sub

        Private Sub cbType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbType.SelectedIndexChanged
            nudValue.Enabled = cbType.SelectedIndex > 0
        End Sub

        Protected Overrides Sub OnNewValue(ByVal ValueText As String)
            lblCurrent.Text = ValueText
        End Sub

        Friend Property Trigger() As TelviZa.Core.Trigger
            Get
                Dim NewTrigger As New TelviZa.Core.Trigger
                ' The value is read before the type is known and thrown away again for index 0.
                NewTrigger.UnitValue = CDbl(nudValue.Value)
                Select Case cbType.SelectedIndex
                    Case 0
                        NewTrigger = Nothing
                    Case 1
                        NewTrigger.Condition = Core.TriggerCondition.SameOrHigherAlways
                    Case 2
                        NewTrigger.Condition = Core.TriggerCondition.SameOrHigherRising
                    Case 3
                        NewTrigger.Condition = Core.TriggerCondition.LowerAlways
                    Case 4
                        NewTrigger.Condition = Core.TriggerCondition.LowerFalling
                    Case Else
                        ' Reached when the translated list has more than five entries and a later
                        ' one is picked.
                        Throw New InvalidProgramException("DaFuq?! Invalid type selected. Maybe invalid translation file.")
                End Select
                Return NewTrigger
            End Get
            Set(ByVal value As TelviZa.Core.Trigger)
                If value Is Nothing Then
                    nudValue.Value = 0
                    cbType.SelectedIndex = 0
                Else
                    ' A Double outside the Decimal range, or NaN, makes CDec throw
                    ' OverflowException.
                    nudValue.Value = CDec(value.UnitValue)
                    ' A condition not listed below leaves the drop-down on its previous selection
                    ' while the value is already updated.
                    Select Case value.Condition
                        Case Core.TriggerCondition.SameOrHigherAlways
                            cbType.SelectedIndex = 1
                        Case Core.TriggerCondition.SameOrHigherRising
                            cbType.SelectedIndex = 2
                        Case Core.TriggerCondition.LowerAlways
                            cbType.SelectedIndex = 3
                        Case Core.TriggerCondition.LowerFalling
                            cbType.SelectedIndex = 4
                    End Select
                End If
            End Set
        End Property

    End Class
End Namespace
