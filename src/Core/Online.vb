Imports System.Collections.Specialized
Imports System.Net
Imports System.Text

Namespace Core
''' <summary>
''' Sends feedback and error reports.
''' </summary>
Friend Module Online

    ''' <summary>
    ''' The program's version and the system it runs on, keys padded to ten characters.
    ''' </summary>
    ''' <remarks>
    ''' The version is the file version of this program's assembly, as the About dialog reads it.
    ''' The system is OS.ToString(), two lines ("System: …" and "Framework: …"). The dialogs add
    ''' their own fields to the collection with the same padding.
    ''' </remarks>
    Friend Function GetSystemInfoCollection() As Dictionary(Of String, String)
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location)
        Dim d As New Dictionary(Of String, String)
        d.Add("Version   ", fvi.FileVersion)
        d.Add("OS        ", OS.ToString())
        Return d
    End Function

    ''' <summary>
    ''' Posts the fields as a form and returns the reply's text.
    ''' </summary>
    ''' <remarks>
    ''' The body is application/x-www-form-urlencoded in UTF-8, the fields in the collection's
    ''' order. Keys are sent as they are, padding included ("Name      " arrives as "Name++++++"):
    ''' a server that writes the fields out one per line keeps them aligned, and one that looks a
    ''' field up must use the padded key. The request goes through the system's proxy
    ''' (WebRequest.DefaultWebProxy, which Mono takes from http_proxy). The reply is read as UTF-8.
    ''' A server that can't be reached, or answers with an HTTP error status, throws a
    ''' WebException.
    ''' </remarks>
    Friend Function SendForm(ByVal Fields As Dictionary(Of String, String), ByVal Target As Uri) As String
        Dim Form As New NameValueCollection
        For Each Field As KeyValuePair(Of String, String) In Fields
            Form.Add(Field.Key, Field.Value)
        Next
        Using Client As New WebClient
            Return Encoding.UTF8.GetString(Client.UploadValues(Target, "POST", Form))
        End Using
    End Function

End Module
End Namespace
