Public Module ReportServer
    Public Sub Run(ByVal ParamArray Args As Object())
        Throw New NotImplementedException
    End Sub
End Module
