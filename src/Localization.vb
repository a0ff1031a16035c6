Imports System.Globalization
Imports System.IO

''' <summary>
''' The texts of every screen. Each language ships as the embedded resource NS + ".Texts.txt"
''' (English, the default) or NS + ".Texts_xx.txt" (xx the two-letter code; the build would put a
''' "Texts.xx.txt" into a satellite assembly instead): one "Key=Value" a line, "\n" in a value
''' is a line break, lines starting with "#" are comments.
''' </summary>
Friend NotInheritable Class Localization

    Private Const Prefix As String = NS & ".Texts"
    Private ReadOnly Tables As New Dictionary(Of String, Dictionary(Of String, String))
    Private _Language As String = ""

    Friend Sub New()
        Dim Wanted As String = CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        If Languages.Contains(Wanted) Then _Language = Wanted
    End Sub

    ''' <summary>
    ''' The two-letter code of the language in use; "en" for the default.
    ''' </summary>
    Friend Property Language() As String
        Get
            Return If(_Language = "", "en", _Language)
        End Get
        Set(ByVal value As String)
            _Language = If(value Is Nothing OrElse value = "en", "", value)
        End Set
    End Property

    ''' <summary>
    ''' The languages shipped; "" stands for the default, English.
    ''' </summary>
    Friend ReadOnly Property Languages() As List(Of String)
        Get
            Dim Result As New List(Of String)
            For Each Name As String In GetType(Localization).Assembly.GetManifestResourceNames
                ' "NS.Texts.txt" is English; "NS.Texts_xx.txt" gives "xx".
                If Name = Prefix & ".txt" Then
                    Result.Add("")
                ElseIf Name.StartsWith(Prefix & "_", StringComparison.Ordinal) AndAlso Name.EndsWith(".txt", StringComparison.Ordinal) Then
                    Result.Add(Name.Substring(Prefix.Length + 1, Name.Length - Prefix.Length - 5))
                End If
            Next
            ' English ("") first, then by code.
            Result.Sort(StringComparer.Ordinal)
            Return Result
        End Get
    End Property

    Default Friend ReadOnly Property Item(ByVal Key As String) As String
        Get
            Return Item(Key, _Language)
        End Get
    End Property

    ''' <summary>
    ''' A key that the language lacks falls back to English; one that English lacks too comes back
    ''' as the key itself.
    ''' </summary>
    Default Friend ReadOnly Property Item(ByVal Key As String, ByVal Language As String) As String
        Get
            Dim Text As String = Nothing
            If GetTable(If(Language = "en", "", Language)).TryGetValue(Key, Text) Then Return Text
            If GetTable("").TryGetValue(Key, Text) Then Return Text
            Return Key
        End Get
    End Property

    Private Function GetTable(ByVal Language As String) As Dictionary(Of String, String)
        SyncLock Tables
            Dim Table As Dictionary(Of String, String) = Nothing
            If Tables.TryGetValue(Language, Table) Then Return Table
            Table = New Dictionary(Of String, String)
            Dim Name As String = If(Language = "", Prefix & ".txt", Prefix & "_" & Language & ".txt")
            Using s As Stream = GetType(Localization).Assembly.GetManifestResourceStream(Name)
                If s IsNot Nothing Then
                    Using Reader As New StreamReader(s, Text.Encoding.UTF8)
                        Do Until Reader.EndOfStream
                            Dim Line As String = Reader.ReadLine
                            Dim Split As Integer = Line.IndexOf("="c)
                            If Line.StartsWith("#", StringComparison.Ordinal) OrElse Split < 0 Then Continue Do
                            Table(Line.Substring(0, Split).Trim) = Line.Substring(Split + 1).Replace("\n", Environment.NewLine)
                        Loop
                    End Using
                End If
            End Using
            Tables(Language) = Table
            Return Table
        End SyncLock
    End Function

End Class
