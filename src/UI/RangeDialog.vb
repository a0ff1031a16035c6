' Lets the user set the lower and upper bounds of a range trigger while showing the latest
' observed value. Two spinners with six decimals constrain each other through their ValueChanged
' handlers. The MinValue and MaxValue properties convert between Decimal in the controls and
' Double for callers. OnNewValue, overridden from DialogBase, updates the current-value label,
' which shows an unknown placeholder until the first value arrives.
Namespace UI

    ''' <summary>
    ''' Dialog displayed to configure a range trigger condition
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class RangeDialog
        Inherits DialogBase

        'Controls
        Private lblMaxValue As New Label
        Private WithEvents nudMaxValue As New NumericUpDown
        Private lblMinValue As New Label
        Private WithEvents nudMinValue As New NumericUpDown
        Private lblCurrentText As New Label
        Private lblCurrent As New Label

        'Constructor
        Friend Sub New()

            'Dialog properties
            Me.Image = Helper.GetImage("Range_128.png")
            Me.Text = App.L("TriggerDialogs.RangeTitle")
            Me.Help = App.L("TriggerDialogs.RangeMessage")

            'Dialog layout
            Me.Controls.AddRange(New Control() _
                {lblMaxValue, nudMaxValue, lblMinValue, nudMinValue, _
                lblCurrentText, lblCurrent})

            lblMaxValue.AutoSize = True
            lblMaxValue.Text = App.L("TriggerDialogs.ValueMax")
            lblMaxValue.Location = New Point(Helper.OPadX, Helper.OPadY + 2)
            nudMaxValue.Bounds = New Rectangle( _
                CInt(DefaultLabelWidth * Helper.MulX), Helper.OPadY, _
                CInt(DefaultControlWidth * Helper.MulX), CInt(21 * Helper.MulY))
            nudMaxValue.DecimalPlaces = 6
            nudMaxValue.TextAlign = HorizontalAlignment.Right
            ' The full Decimal range is allowed at first; the handlers below narrow it once either
            ' value changes.
            nudMaxValue.Minimum = Decimal.MinValue
            nudMaxValue.Maximum = Decimal.MaxValue

            lblMinValue.AutoSize = True
            lblMinValue.Text = App.L("TriggerDialogs.ValueMin")
            lblMinValue.Location = New Point(Helper.OPadX, nudMaxValue.Bottom + Helper.IPadY + 2)
            nudMinValue.Bounds = New Rectangle( _
                nudMaxValue.Left, nudMaxValue.Bottom + Helper.IPadY, _
                nudMaxValue.Width, nudMaxValue.Height)
            nudMinValue.DecimalPlaces = 6
            nudMinValue.TextAlign = HorizontalAlignment.Right
            nudMinValue.Minimum = Decimal.MinValue
            nudMinValue.Maximum = Decimal.MaxValue

            lblCurrentText.AutoSize = True
            lblCurrentText.Text = App.L("TriggerDialogs.Current")
            lblCurrentText.Location = New Point(Helper.OPadX, nudMinValue.Bottom + Helper.IPadY)
            lblCurrent.AutoSize = True
            lblCurrent.Text = App.L("TriggerDialogs.Unknown")
            lblCurrent.Location = New Point(nudMaxValue.Left, nudMinValue.Bottom + Helper.IPadY)

            'Finish
            ApplyLayout()
        End Sub

        'Handle min/ax validation
        Private Sub nudMaxValue_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudMaxValue.ValueChanged
            ' When the maximum moves, the minimum spinner's upper bound moves with it, so the
            ' minimum cannot be entered above the maximum. The handler below does the same in
            ' reverse.
            nudMinValue.Maximum = nudMaxValue.Value
        End Sub
        Private Sub nudMinValue_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudMinValue.ValueChanged
            nudMaxValue.Minimum = nudMinValue.Value
        End Sub

        'Handle new value
        Protected Overrides Sub OnNewValue(ByVal ValueText As String)
            ' The caller's text is shown as it is, without parsing.
            lblCurrent.Text = ValueText
        End Sub

        ''' <summary>
        ''' Gets or sets the minimum value if the range
        ''' </summary>
        Friend Property MinValue() As Double
            Get
                ' An empty or inverted range reads as zero: with both spinners at 5, MinValue and
                ' MaxValue each return 0.
                If nudMaxValue.Value <= nudMinValue.Value Then Return 0
                Return CDbl(nudMinValue.Value)
            End Get
            Set(ByVal value As Double)
                ' An assigned value outside the control's current bounds throws, and those bounds
                ' follow the other spinner. A new range must therefore be set in an order that
                ' never crosses the current opposite bound. CDec also throws for a Double beyond
                ' the range of Decimal.
                nudMinValue.Value = CDec(value)

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the maximum value of the range
        ''' </summary>
        ''' <value>The maximum value of the range</value>
        ''' <returns>The currently set maximum value</returns>
        Friend Property MaxValue() As Double
            Get
                If nudMaxValue.Value <= nudMinValue.Value Then Return 0
                Return CDbl(nudMaxValue.Value)
            End Get
            Set(ByVal value As Double)
                nudMaxValue.Value = CDec(value)
            End Set
        End Property

    End Class

End Namespace
