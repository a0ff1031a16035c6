Namespace UI
Partial Friend NotInheritable Class ChartControl

    Private Sub PrepareLegend()
        Throw New NotImplementedException
    End Sub

    Private Sub CreateChart()
        Throw New NotImplementedException
    End Sub

End Class
End Namespace
