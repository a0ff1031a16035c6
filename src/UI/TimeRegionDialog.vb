' Edits a time-of-day window with two up-down pickers showing hours, minutes and seconds only.
' Setters place the given time on a fixed placeholder day, and getters hand back just the time on
' year 1, January 1, or the default Date for both ends when the pickers show identical values.
Namespace UI
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class TimeRegionDialog
        Inherits DialogBase

        Private lblStartTime As New Label
        Private WithEvents dtpStartTime As New DateTimePicker
        Private lblEndTime As New Label
        Private WithEvents dtpEndTime As New DateTimePicker

        Friend Sub New()
            Image = GetImage("Time_128.png")
            Text = L("TriggerDialogs.RegionTitle")
            Help = L("TriggerDialogs.RegionMessage")

            Controls.AddRange(New Control() {lblStartTime, dtpStartTime, lblEndTime, dtpEndTime})

            lblStartTime.AutoSize = True
            lblStartTime.Text = L("TriggerDialogs.RegionStart")
            lblStartTime.Location = New Point(OPadX, OPadY + 2)
            dtpStartTime.Bounds = New Rectangle(CInt(DefaultLabelWidth * MulX), OPadY, CInt(DefaultControlWidth * MulX), CInt(21 * MulY))
            dtpStartTime.CustomFormat = "HH:mm:ss"
            dtpStartTime.Format = DateTimePickerFormat.Custom
            dtpStartTime.ShowUpDown = True

            lblEndTime.AutoSize = True
            lblEndTime.Text = L("TriggerDialogs.RegionEnd")
            lblEndTime.Location = New Point(OPadX, dtpStartTime.Bottom + IPadY + 2)
            dtpEndTime.Bounds = New Rectangle(dtpStartTime.Left, dtpStartTime.Bottom + IPadY, dtpStartTime.Width, dtpStartTime.Height)
            dtpEndTime.CustomFormat = "HH:mm:ss"
            dtpEndTime.Format = DateTimePickerFormat.Custom
            dtpEndTime.ShowUpDown = True

            ApplyLayout()
        End Sub

        Friend Property StartTime() As Date
            Get
                ' Equal start and end count as no region; Nothing here is the default Date,
                ' midnight of year 1.
                If dtpStartTime.Value = dtpEndTime.Value Then Return Nothing
                ' Seconds resolution only: milliseconds and the picker's day are dropped, e.g.
                ' 14:05:30.250 becomes 14:05:30.
                Return New Date(1, 1, 1, dtpStartTime.Value.Hour, dtpStartTime.Value.Minute, dtpStartTime.Value.Second)
            End Get
            Set(ByVal value As Date)
                ' Building from hour, minute and second alone zeroes milliseconds and fixes the
                ' day, so the equality test in the getters compares only whole-second times.
                dtpStartTime.Value = New Date(2000, 1, 1, value.Hour, value.Minute, value.Second)
            End Set
        End Property

        Friend Property EndTime() As Date
            Get
                ' Same empty-region rule as StartTime, so both getters agree.
                If dtpStartTime.Value = dtpEndTime.Value Then Return Nothing
                Return New Date(1, 1, 1, dtpEndTime.Value.Hour, dtpEndTime.Value.Minute, dtpEndTime.Value.Second)
            End Get
            Set(ByVal value As Date)
                dtpEndTime.Value = New Date(2000, 1, 1, value.Hour, value.Minute, value.Second)
            End Set
        End Property
    End Class
End Namespace
