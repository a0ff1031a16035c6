Namespace UI.LCD
Partial Friend Class LcdBase

    Shared Sub New()
        Throw New NotImplementedException
    End Sub

End Class
End Namespace
