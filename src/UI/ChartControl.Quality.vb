' Lets the user choose the text quality from a submenu. The popup checks the item that matches
' Quality. Each click stores the mode, sets ForceRedraw so Update rebuilds the background and
' legend, and then updates. SetupTextQuality treats only LQ differently, so HQ and Normal draw
' text the same way.
Namespace UI
Partial Friend NotInheritable Class ChartControl

#Region "Context Menu"

    Private Sub ContextQuality_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextQuality.Popup
        ContextQualityHigh.Checked = (Quality = QualityMode.HQ)
        ContextQualityNormal.Checked = (Quality = QualityMode.Normal)
        ContextQualityLow.Checked = (Quality = QualityMode.LQ)
    End Sub

#End Region

#Region "Context Menu Handlers"

    Private Sub ContextQualityHigh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextQualityHigh.Click
        Quality = QualityMode.HQ
        ForceRedraw = True
        Me.Update()
    End Sub

    Private Sub ContextQualityNormal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextQualityNormal.Click
        Quality = QualityMode.Normal
        ForceRedraw = True
        Me.Update()
    End Sub

    Private Sub ContextQualityLow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextQualityLow.Click
        Quality = QualityMode.LQ
        ForceRedraw = True
        Me.Update()
    End Sub

#End Region

End Class
End Namespace
