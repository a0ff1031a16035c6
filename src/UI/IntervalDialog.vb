' Lets the user pick an interval in hours, minutes and seconds with a time-format picker that
' shows up-down arrows, and exposes that interval through the Trigger property. The picker's date
' part carries no meaning.
Namespace UI

    ''' <summary>
    ''' Dialog displayed to configure a time interval trigger condition
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class IntervalDialog
        Inherits DialogBase

        'Controls
        Private lblValue As New Label
        Private dtpValue As New DateTimePicker

        'Constructor
        Friend Sub New()

            'Dialog properties
            Me.Image = Helper.GetImage("Interval_128.png")
            Me.Text = App.L("TriggerDialogs.IntervalTitle")
            Me.Help = App.L("TriggerDialogs.IntervalMessage")

            'Dialog layout
            Me.Controls.AddRange(New Control() _
                {lblValue, dtpValue})

            lblValue.AutoSize = True
            lblValue.BackColor = Color.White
            lblValue.Text = App.L("TriggerDialogs.Value")
            lblValue.Location = New Point(Helper.OPadX, Helper.OPadY + 2)
            dtpValue.Bounds = New Rectangle( _
                CInt(DefaultLabelWidth * Helper.MulX), Helper.OPadY, _
                CInt(DefaultControlWidth * Helper.MulX), CInt(21 * Helper.MulY))
            dtpValue.Format = DateTimePickerFormat.Time
            dtpValue.ShowUpDown = True

            'Finish
            ApplyLayout()
        End Sub

        ''' <summary>
        ''' Gets or sets the time interval
        ''' </summary>
        Friend Property Trigger() As TimeSpan
            Get
                ' Only the time of day is read, so the result always lies between zero and
                ' 23:59:59.
                Return New TimeSpan(dtpValue.Value.Hour, dtpValue.Value.Minute, dtpValue.Value.Second)
            End Get
            Set(ByVal value As TimeSpan)
                ' Days are dropped: a TimeSpan of one day and 2:30:00 shows as 02:30:00 and reads
                ' back as 2:30:00. A negative interval gives negative components, which the
                ' DateTime constructor rejects.
                dtpValue.Value = New DateTime(2000, 1, 1, value.Hours, value.Minutes, value.Seconds)
            End Set
        End Property

    End Class

End Namespace
