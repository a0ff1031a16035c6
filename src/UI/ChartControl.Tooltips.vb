' Flips the tooltip menu check and copies it into ShowTooltips, which OnPaint reads, then repaints
' only the chart area.
Namespace UI
Partial Friend NotInheritable Class ChartControl

#Region "Context Menu"

    Private Sub ContextShowTooltips_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextShowTooltips.Click
        ContextShowTooltips.Checked = Not ContextShowTooltips.Checked
        ShowTooltips = ContextShowTooltips.Checked
        Invalidate(ChartBounds)
    End Sub

#End Region

End Class
End Namespace
