Namespace Core
''' <summary>
''' Sends feedback and error reports.
''' </summary>
Friend Module Online

    ''' <summary>
    ''' The program's version and the system it runs on, keys padded to ten characters.
    ''' </summary>
    Friend Function GetSystemInfoCollection() As Dictionary(Of String, String)
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Posts the fields as a form and returns the reply's text.
    ''' </summary>
    Friend Function SendForm(ByVal Fields As Dictionary(Of String, String), ByVal Target As Uri) As String
        Throw New NotImplementedException
    End Function

End Module
End Namespace
