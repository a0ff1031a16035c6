Imports System.IO
Imports System.Text.RegularExpressions
Imports TelviZa

''' <summary>
''' Languages through App.L as the main window uses it: File > Language, the fallback of a missing
''' key, the shipped text files, and the screens that show the texts (dialogs, Help, About).
''' </summary>
Public Class LanguageTests

    ''' <summary>
    ''' Matches composite-format items and captures their index in group 1: "{0}", "{1,5}" and
    ''' "{2:d}" yield 0, 1 and 2, so alignment and format parts do not hide an index.
    ''' </summary>
    Private Shared ReadOnly Placeholder As New Regex("\{(\d+)(?:[,:][^}]*)?\}")

    ''' <summary>
    ''' Picks a language from File > Language; the item text starts with the two-letter code.
    ''' </summary>
    Private Shared Sub Choose(ByVal Code As String)
        ' The popup handler runs first, as when the user opens the menu, so the items read next
        ' are the ones the menu would show.
        Dim MenuFileLanguage As MenuItem = Member(Of MenuItem)("MenuFileLanguage")
        Ui.Call("MenuFileLanguage_Popup", MenuFileLanguage, EventArgs.Empty)
        ' First throws if no item starts with the code. The ordinal comparison means "de" matches
        ' only that exact lowercase prefix.
        Dim Item As MenuItem = Ui.Run(Function() MenuFileLanguage.MenuItems.Cast(Of MenuItem).First(Function(m) m.Text.StartsWith(Code, StringComparison.Ordinal)))
        ' The chosen item is passed as the sender, so the click handler can tell from it which
        ' language was picked.
        Ui.Call("MenuFileLanguageItem_Click", Item, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A control or menu of the main window; WithEvents ones are properties.
    ''' </summary>
    Private Shared Function Member(Of T)(ByVal Name As String) As T
        ' A non-public instance property is looked up first. If the name has none, the plain field
        ' is read instead through Ui.GetField.
        Dim P As Reflection.PropertyInfo = Ui.MainForm.GetType.GetProperty(Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        ' The property is read on the UI thread through Ui.Run. DirectCast throws if the member is
        ' not of type T.
        Return DirectCast(If(P Is Nothing, Ui.GetField(Name), Ui.Run(Function() P.GetValue(Ui.MainForm))), T)
    End Function

    <Fact>
    Public Sub FileLanguageListsEnglishAndGermanAndSwitchingRelabelsTheWindow()
        Dim MenuFileLanguage As MenuItem = Member(Of MenuItem)("MenuFileLanguage")
        Dim MenuFile As MenuItem = Member(Of MenuItem)("MenuFile")
        Dim Log As ListView = Member(Of ListView)("lvLog")
        Dim Chart As Control = Member(Of Control)("Chart")
        Dim Lcd As Control = Member(Of Control)("Lcd")
        Try
            ' Switching to German and then back to English checks relabelling in both directions
            ' and leaves English as the last state.
            For Each Code As String In {"de", "en"}
                Choose(Code)
                Assert.Equal(Code, App.L.Language)
                ' The menu lists the codes as en, de whichever language is active. Only the first
                ' two characters of each item are compared.
                Assert.Equal({"en", "de"}, Ui.Run(Function() MenuFileLanguage.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text.Substring(0, 2)).ToArray()))
                ' Expected texts come from App.L with an explicit code, so the test holds whatever
                ' words the files contain.
                Assert.Equal(App.L("MainForm.Menu.File", Code), Ui.Run(Function() MenuFile.Text))
                Assert.Equal(App.L("MainForm.Log.Time", Code), Ui.Run(Function() Log.Columns(2).Text))
                ' Contains is used because these context menus hold other items besides the save
                ' entry.
                Assert.Contains(App.L("ChartControl.Context.SaveImage", Code), Ui.Run(Function() Chart.ContextMenu.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text).ToList()))
                Assert.Contains(App.L("LCD.Context.SaveImage", Code), Ui.Run(Function() Lcd.ContextMenu.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text).ToList()))
            Next
            ' Without this, two files with identical texts would let the loop pass even though no
            ' label changed.
            Assert.NotEqual(App.L("MainForm.Menu.File", "de"), App.L("MainForm.Menu.File", "en"))
        Finally
            ' English is restored even when an assertion fails, so later tests that call App.L
            ' without a code see English.
            App.L.Language = "en"
        End Try
    End Sub

    ''' <summary>
    ''' A key no language has comes back as itself; a language without a file gets English.
    ''' </summary>
    <Theory>
    <InlineData("en")>
    <InlineData("de")>
    <InlineData("fr")>
    Public Sub AMissingKeyComesBackAsItselfAndAMissingLanguageAsEnglish(ByVal Code As String)
        ' A key that is in no file is returned unchanged for every code, including one with no
        ' file.
        Assert.Equal("No.Such.Key", App.L("No.Such.Key", Code))
        ' "fr" has no file, so its text must equal the English one.
        If Code = "fr" Then Assert.Equal(App.L("MainForm.Menu.File", "en"), App.L("MainForm.Menu.File", Code))
    End Sub

    ''' <summary>
    ''' Both files hold the same keys with the same placeholders; only the keys that callers fill
    ''' with String.Format (FormatKeys) have any, and each of them uses exactly its callers'
    ''' arguments. Split values keep the shape their callers need.
    ''' </summary>
    <Fact>
    Public Sub BothLanguagesHoldTheSameKeysPlaceholdersAndShapes()
        ' Maps each key to the number of arguments its callers pass to String.Format.
        ' AboutDialog.Version takes 3, the major, minor and date that the About test formats. Keys
        ' that are not listed count as 0.
        Dim FormatKeys As New Dictionary(Of String, Integer) From {
            {"AboutDialog.Title", 1}, {"AboutDialog.Version", 3}, {"ConnectServerDialog.Message", 1}, {"ConnectServerDialog.AutoDiscovery", 1},
            {"DeviceDialog.DeviceInfo", 2}, {"DeviceDialog.InstallDriver", 1}, {"DeviceDialog.InstallNoDriver", 1}, {"DeviceDialog.Manual", 1},
            {"DeviceDialog.NoManual", 1}, {"ErrorDialog.Failure", 1}, {"FeedbackDialog.Failure", 1}, {"HelpForm.Title", 1},
            {"MainForm.Alert.AlertReached", 3}, {"MainForm.Error.ArgumentError", 1}, {"MainForm.Error.UnknownArgument", 1},
            {"MainForm.Error.UnknownDevice", 1}, {"MainForm.Error.DeviceInUse", 1}, {"MainForm.Info.At", 1},
            {"MainForm.Menu.ConnectionDevice", 1}, {"MainForm.Menu.ConnectionCloseServer", 1}, {"MainForm.PacketLoss", 1},
            {"MainForm.Warning.BattEmpty", 1}, {"MainForm.Warning.NetConnect.ReceivingData", 1},
            {"MainForm.Warning.NetConnect.ProcessingData.Message", 1}, {"MainForm.Warning.IntervallTrigger.Message", 1},
            {"MainForm.Warning.RegionWaiting.Message", 2}, {"StartServerDialog.YourIPs", 1}}
        ' Keys are read from the embedded resources directly rather than through App.L, so a key
        ' missing from one file cannot be hidden by the fallback.
        Dim En As List(Of String) = Keys("TelviZa.Texts.txt"), De As List(Of String) = Keys("TelviZa.Texts_de.txt")
        ' Comparing sorted sequences requires the same keys, each the same number of times, in any
        ' order.
        Assert.Equal(En.OrderBy(Function(k) k), De.OrderBy(Function(k) k))
        ' No duplicates in English. Together with the previous line, this also rules out
        ' duplicates in German.
        Assert.Equal(En.Count, En.Distinct.Count)
        For Each Key As String In En
            Dim Count As Integer = 0
            ' TryGetValue leaves Count at 0 for a key not in FormatKeys.
            FormatKeys.TryGetValue(Key, Count)
            For Each Code As String In {"en", "de"}
                Dim Text As String = App.L(Key, Code)
                ' Collects the distinct indices, sorted. "{1} of {0} ({1})" gives 0, 1.
                Dim Used As IEnumerable(Of Integer) = Placeholder.Matches(Text).Cast(Of Match).Select(Function(m) CInt(m.Groups(1).Value)).Distinct.OrderBy(Function(i) i)
                ' For Count 3 the text must use 0, 1 and 2, each at least once, and no other
                ' index. For Count 0 the text must have no placeholder.
                Assert.True(Enumerable.Range(0, Count).SequenceEqual(Used), Code & ": " & Key & "=" & Text)
                If Count > 0 Then
                    ' Throws FormatException on a malformed item, such as an unclosed brace. Dates
                    ' are passed so that a date format inside an item can be applied.
                    String.Format(App.SCul, Text, Enumerable.Repeat(CObj(Date.Now), Count).ToArray())
                Else : Assert.False(Text.Contains("{") OrElse Text.Contains("}"), Code & ": " & Key)
                End If
            Next
        Next
        ' Every FormatKeys entry must be a real key, so a renamed key cannot leave an entry that
        ' tests nothing.
        Assert.True(FormatKeys.Keys.All(Function(k) En.Contains(k)))

        For Each Code As String In {"en", "de"}
            ' Splits on CR and LF as separate characters with empty entries dropped, so CRLF
            ' breaks produce no blank pieces. Five values must remain.
            Assert.Equal(5, App.L("TriggerDialogs.TriggerValues", Code).Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries).Length)
            ' Filters alternate a description and a pattern. Only the patterns are compared, so
            ' the descriptions may be translated freely.
            Assert.Equal({"*.xml", "*.*", "*.csv", "*.txt"}, Patterns(App.L("MainForm.File.OpenFilter", Code)))
            Assert.Equal({"*.xml", "*.*", "*.csv", "*.txt"}, Patterns(App.L("MainForm.File.SaveFilter", Code)))
            Assert.Equal({"*.png", "*.bmp", "*.jpg"}, Patterns(App.L("ChartControl.Context.SaveImageFilter", Code)))
            Assert.Equal({"*.png", "*.bmp", "*.jpg"}, Patterns(App.L("LCD.Context.SaveImageFilter", Code)))
            ' The trailing space must survive loading from the file.
            Assert.EndsWith(" ", App.L("MainForm.ConnectedWith", Code))
            ' The key exists in both files with an empty value.
            Assert.Equal("", App.L("Links.Virtual_Meter", Code))
        Next
    End Sub

    Private Shared Function Keys(ByVal Resource As String) As List(Of String)
        Using Reader As New StreamReader(GetType(App).Assembly.GetManifestResourceStream(Resource))
            ' Drops empty lines, lines beginning with "#" and lines without "=". The key is the
            ' trimmed text before the first "=", so "A.B = x=y" gives "A.B".
            Return Reader.ReadToEnd.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) Not l.StartsWith("#") AndAlso l.Contains("=")).Select(Function(l) l.Substring(0, l.IndexOf("="c)).Trim).ToList()
        End Using
    End Function

    Private Shared Function Patterns(ByVal Filter As String) As String()
        ' Keeps the odd positions of the "|"-split: "Images|*.png|All|*.*" gives {"*.png", "*.*"}.
        Return Filter.Split("|"c).Where(Function(p, i) i Mod 2 = 1).ToArray()
    End Function

    ''' <summary>
    ''' Each dialog of the menus opens with its image and only texts from the files.
    ''' </summary>
    <Theory>
    <InlineData("MenuAdvancedAlert_Click")>
    <InlineData("MenuAdvancedTrigger_Click")>
    <InlineData("MenuAdvancedMinMax_Click")>
    <InlineData("MenuAdvancedInterval_Click")>
    <InlineData("MenuAdvancedTimeRegion_Click")>
    <InlineData("MenuConnectionDevice_Click")>
    <InlineData("MenuConnectionStartStopServer_Click")>
    <InlineData("MenuHelpFeedback_Click")>
    Public Sub EveryDialogOpensWithItsImageAndTexts(ByVal Handler As String)
        Dim Texts As New List(Of String), HasImage As Boolean
        Ui.OnWindow = Function(F)
                          ' HasImage is overwritten by each window seen, so the last one decides,
                          ' while Texts collects from every window.
                          HasImage = All(F).OfType(Of PictureBox).Any(Function(p) p.Image IsNot Nothing)
                          ' Label and Button texts at any depth are collected through All.
                          Texts.AddRange(All(F).Where(Function(c) TypeOf c Is Label OrElse TypeOf c Is Button).Select(Function(c) c.Text))
                          Return False
                      End Function
        Try
            Ui.Call(Handler, Ui.MainForm, EventArgs.Empty)
        Finally
            ' The callback is cleared even on failure, so it cannot catch windows opened by later
            ' tests.
            Ui.OnWindow = Nothing
        End Try
        Assert.True(HasImage, Handler)
        Assert.NotEmpty(Texts)
        ' Rejects the fallback texts and any text shaped like a bare key. "MainForm.Menu.File"
        ' matches the pattern, and it is what App.L returns for a missing key.
        Assert.DoesNotContain(Texts, Function(t) t.Contains("No text set") OrElse t.Contains("No help set") OrElse Regex.IsMatch(t, "^[A-Za-z]+\.[A-Za-z.]+$"))
    End Sub

    Private Shared Function All(ByVal Parent As Control) As IEnumerable(Of Control)
        ' Depth-first and pre-order: each child comes just before its own descendants. The parent
        ' itself is not included.
        Return Parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(All(c)))
    End Function

    <Fact>
    Public Sub HelpWritesThePageOfTheLanguageAndNavigatesToIt()
        Dim Page As String = Nothing, Title As String = Nothing
        Ui.OnWindow = Function(F)
                          ' Reads the help window's private TempFile field, the file holding the
                          ' page the window shows.
                          Dim TempFile As String = DirectCast(F.GetType.GetField("TempFile", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(F), String)
                          Page = File.ReadAllText(TempFile) : Title = F.Text
                          Return False
                      End Function
        Try
            Choose("de")
            Ui.Call("MenuHelpHelp_Click", Ui.MainForm, EventArgs.Empty)
            ' Page becomes non-null only inside the callback, so this waits for the help window to
            ' appear and read its file.
            Assert.True(Ui.WaitFor(Function() Page IsNot Nothing, 30))
        Finally
            Ui.OnWindow = Nothing
            ' Cleanup clears the callback and restores English even if the wait fails.
            App.L.Language = "en"
        End Try
        ' The German title template is filled with the one argument shown here.
        Assert.Equal(String.Format(App.L("HelpForm.Title", "de"), "ENV Tool"), Title)
        Assert.Contains("<html", Page)
        ' A German word must appear, proving that the page was written in the chosen language.
        Assert.Contains("Verbindung", Page)
    End Sub

    <Fact>
    Public Sub AboutShowsNameVersionWithBuildDateAndCopyright()
        Dim Texts As New List(Of String)
        Ui.OnWindow = Function(F)
                          ' Only labels placed directly on the window are read. Nested controls
                          ' are not searched.
                          Texts.AddRange(F.Controls.OfType(Of Label).Select(Function(l) l.Text))
                          Return False
                      End Function
        Try
            Ui.Call("MenuHelpAbout_Click", Ui.MainForm, EventArgs.Empty)
        Finally
            Ui.OnWindow = Nothing
        End Try
        Dim v As Version = New Version(FileVersionInfo.GetVersionInfo(GetType(App).Assembly.Location).FileVersion)
        ' The build number holds the year, and the revision holds month times 100 plus day:
        ' revision 1105 gives month 11 and day 5.
        Dim Built As New Date(v.Build, v.Revision \ 100, v.Revision Mod 100)
        Assert.Contains("TelviZa ENV Tool", Texts)
        ' Formatted with the same culture and the same three arguments as the dialog is expected
        ' to use.
        Assert.Contains(String.Format(App.SCul, App.L("AboutDialog.Version"), v.Major, v.Minor, Built), Texts)
        Assert.Contains(Texts, Function(t) t.StartsWith("Copyright", StringComparison.Ordinal) AndAlso t.Contains("TelviZa"))
    End Sub

End Class
