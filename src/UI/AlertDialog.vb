' Edits an alert trigger in a dialog built on DialogBase. A combo box chooses between no alert and
' four threshold conditions, a numeric box holds the threshold, and a label shows the live reading
' that DialogBase pushes through OnNewValue. The Trigger property converts between a Trigger
' object and the two input controls in both directions. It relies on the combo entries appearing
' in the same order as its Select Case branches.
Imports TelviZa.Core

Namespace UI
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class AlertDialog : Inherits DialogBase

    Private lblValue As New Label
    Private nudValue As New NumericUpDown
    Private lblCurrentText As New Label
    Private lblCurrent As New Label
    Private WithEvents cbType As New ComboBox

    Friend Sub New()
        Image = Helper.GetImage("Alarm_128.png")
        Text = App.L("TriggerDialogs.AlertTitle")
        Help = App.L("TriggerDialogs.AlertMessage")

        ' Controls here is DialogBase's property for the content panel, so these children land in
        ' the panel that ApplyLayout later sizes around them.
        Controls.AddRange(New Control() {lblValue, cbType, nudValue, _
                                         lblCurrentText, lblCurrent})

        lblValue.AutoSize = True
        lblValue.Text = App.L("TriggerDialogs.Value")
        lblValue.Location = New Point(Helper.OPadX, Helper.OPadX + 2)

        cbType.Bounds = New Rectangle(CInt(DefaultLabelWidth * Helper.MulX), Helper.OPadY, _
                                      CInt(DefaultControlWidth * Helper.MulX), CInt(21.0F * Helper.MulY))
        cbType.DropDownStyle = ComboBoxStyle.DropDownList
        ' Entries come from one localized string split at line breaks; RemoveEmptyEntries drops
        ' the empty piece a CR LF pair would otherwise leave between lines. Their order must match
        ' the indexes used in Trigger.
        cbType.Items.AddRange(App.L("TriggerDialogs.TriggerValues").Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
        ' Setting the index here already raises SelectedIndexChanged, so the value box starts
        ' disabled for the first entry.
        cbType.SelectedIndex = 0

        nudValue.Bounds = New Rectangle(cbType.Left, cbType.Bottom + Helper.IPadY, _
                                        cbType.Width, cbType.Height)
        nudValue.DecimalPlaces = 6
        nudValue.TextAlign = HorizontalAlignment.Right
        ' The full Decimal range lets any UnitValue handed to the Trigger setter be assigned
        ' without a range exception.
        nudValue.Minimum = Decimal.MinValue
        nudValue.Maximum = Decimal.MaxValue

        lblCurrentText.AutoSize = True
        lblCurrentText.Text = App.L("TriggerDialogs.Current")
        lblCurrentText.Location = New Point(Helper.OPadX, nudValue.Bottom + Helper.IPadY)

        lblCurrent.AutoSize = True
        lblCurrent.Text = App.L("TriggerDialogs.Unknown")
        lblCurrent.Location = New Point(cbType.Left, nudValue.Bottom + Helper.IPadY)

        ' Runs last because it measures the children placed above.
        ApplyLayout()
    End Sub

    Private Sub cbType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
       Handles cbType.SelectedIndexChanged
        ' Index 0 is the entry for which the getter returns no trigger, so the threshold is not
        ' editable there.
        nudValue.Enabled = cbType.SelectedIndex > 0
    End Sub

    Protected Overrides Sub OnNewValue(ByVal ValueText As String)
        lblCurrent.Text = ValueText
    End Sub

    Friend Property Trigger() As Trigger
        Get
            Dim T As New Trigger()
            T.UnitValue = nudValue.Value

            ' Index 0 returns Nothing instead of a Trigger; an index past 4 means the translated
            ' list has more entries than this mapping handles.
            Select Case cbType.SelectedIndex
                Case 0 : T = Nothing
                Case 1 : T.Condition = TriggerCondition.SameOrHigherAlways
                Case 2 : T.Condition = TriggerCondition.SameOrHigherRising
                Case 3 : T.Condition = TriggerCondition.LowerAlways
                Case 4 : T.Condition = TriggerCondition.LowerFalling
                Case Else : Throw New InvalidProgramException("DaFuq?! Invalid type selected. Maybe invalid translation file.")
            End Select

            Return T
        End Get
        Set(ByVal value As Trigger)
            If value Is Nothing Then
                nudValue.Value = Decimal.Zero
                cbType.SelectedIndex = 0
            Else
                ' A condition matched by no branch below leaves the previous combo selection in
                ' place.
                nudValue.Value = value.UnitValue

                Select Case value.Condition
                    Case TriggerCondition.SameOrHigherAlways : cbType.SelectedIndex = 1
                    Case TriggerCondition.SameOrHigherRising : cbType.SelectedIndex = 2
                    Case TriggerCondition.LowerAlways : cbType.SelectedIndex = 3
                    Case TriggerCondition.LowerFalling : cbType.SelectedIndex = 4
                End Select
            End If
        End Set
    End Property

End Class
End Namespace
