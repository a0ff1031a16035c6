Imports System.IO
Imports System.Reflection
Imports TelviZa
Imports TelviZa.Core

''' <summary>
''' What MainForm records from the frames its connection hands it, with each Advanced filter, and
''' its file jobs: the save dialogs, File > Open, the log's selection save and auto save.
''' </summary>
Public Class RecordingTests : Implements IDisposable

    ''' <summary>
    ''' Leaves the program as it started for the other test classes: empty log, no unit, no
    ''' filters, the start's LCD.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Fresh()
        Ui.Run(Sub() App.LastUnit = Nothing)
        Ui.Call("CheckLCD", "TelviZa.Devices.Dummy")
    End Sub

    ''' <summary>
    ''' File > New with every filter off and the unit "V" already known, so the next frame counts.
    ''' </summary>
    Private Shared Sub Fresh()
        Ui.Call("MenuFileNew_Click", Nothing, EventArgs.Empty)
        ' The start's argument error message comes first, so later counts of Seen hold.
        Ui.WaitFor(Function() Ui.Mark() > 0)
        Ui.Run(Sub()
                   App.LastUnit = "V" : App.LastFrame = Nothing
               End Sub)
        For Each Name As String In {"Pause", "ManualTrigger"}
            Ui.SetField(Name, False)
        Next
        For Each Name As String In {"AlertTrigger", "StartTrigger"}
            Ui.SetField(Name, Nothing)
        Next
        Ui.SetField("MinValue", 0.0) : Ui.SetField("MaxValue", 0.0)
        Ui.SetField("IntervalTrigger", TimeSpan.Zero)
        Ui.SetField("StartTime", Date.MinValue) : Ui.SetField("EndTime", Date.MinValue)
    End Sub

    ''' <summary>Hands MainForm a Virtual Meter frame as its connection does.</summary>
    Private Shared Sub Feed(ParamArray Volts As Double())
        For Each V As Double In Volts
            Dim Frame As New Devices.Virtual_Meter(BitConverter.GetBytes(V))
            Ui.Call("Connection_DataRecieved", Nothing, New Connection.DataRecievedEventArgs(Frame))
        Next
    End Sub

    Private Shared Function Recorded() As Double()
        Return Ui.Run(Function() App.Data.Items.Select(Function(x) x.UnitValue).ToArray())
    End Function

    Private Shared Function Text(ByVal Name As String) As String
        Dim Item As Control = DirectCast(Ui.GetField(Name), Control)
        Return Ui.Run(Function() Item.Text)
    End Function

    ''' <summary>
    ''' Lets the next file dialog choose FileName with the file type whose pattern is *.Extension,
    ''' then press OK. Mono's dialog form keeps its FileDialog in "owner"; name box TabIndex 1,
    ''' type box TabIndex 2.
    ''' </summary>
    Private Shared Sub ChooseFile(ByVal FileName As String, ByVal Extension As String)
        Ui.OnWindow = Function(F)
                          Dim Owner As FileDialog = TryCast(F.GetType.GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(F), FileDialog)
                          If Owner Is Nothing Then Return False
                          Ui.OnWindow = Nothing
                          Dim Parts As String() = Owner.Filter.Split("|"c)
                          Dim Boxes As List(Of ComboBox) = F.Controls.OfType(Of ComboBox).ToList()
                          Boxes.First(Function(b) b.TabIndex = 2).SelectedIndex = Enumerable.Range(0, Parts.Length \ 2).First(Function(i) Parts(2 * i + 1).ToLowerInvariant.Contains("*." & Extension))
                          Boxes.First(Function(b) b.TabIndex = 1).Text = FileName
                          F.AcceptButton.PerformClick()
                          Return True
                      End Function
    End Sub

    <Fact>
    Public Sub FirstFrameOfANewUnitIsDroppedThenFramesAreRecordedAndShown()
        Fresh()
        Ui.Run(Sub() App.LastUnit = Nothing)
        ' The labels are updated before each frame is stored: from the still empty store for the
        ' first, so the last frame here shows the statistics of the ones before it.
        Feed(0.001, 0.002, Double.PositiveInfinity, 0.003, 0.0025)
        Assert.Equal({0.002, Double.PositiveInfinity, 0.003, 0.0025}, Recorded())
        Assert.Equal(4, Ui.Run(Function() DirectCast(Ui.GetField("_lvLog"), ListView).Items.Count))
        Dim Sep As String = App.SCul.NumberFormat.NumberDecimalSeparator
        Assert.Equal("2" & Sep & "000 mV", Text("lblMin"))
        Assert.Equal("∞ + 3" & Sep & "000 mV", Text("lblMax"))
    End Sub

    <Fact>
    Public Sub PauseRecordsNothingUntilSwitchedOff()
        Fresh()
        ' A range set before any frame arrived: Pause's warning update must not need a frame.
        Ui.SetField("MinValue", -10.0) : Ui.SetField("MaxValue", 10.0)
        Ui.Call("MenuPause_Click", Nothing, EventArgs.Empty)
        Feed(1, 2)
        Ui.Call("MenuPause_Click", Nothing, EventArgs.Empty)
        Feed(3)
        Assert.Equal({3.0}, Recorded())
    End Sub

    <Fact>
    Public Sub AlertShowsOnceWhenItsConditionIsMet()
        Fresh()
        Ui.SetField("AlertTrigger", New Trigger With {.UnitValue = 5, .Condition = TriggerCondition.SameOrHigherRising})
        Dim Mark As Integer = Ui.Mark()
        Feed(1, 4)
        Assert.Empty(Ui.SeenSince(Mark))
        Feed(6, 1, 7)
        Assert.True(Ui.WaitFor(Function() Ui.SeenSince(Mark).Count = 1))
        Ui.Settle()
        Assert.Single(Ui.SeenSince(Mark))
        Assert.Equal({1.0, 4, 6, 1, 7}, Recorded())
    End Sub

    <Fact>
    Public Sub ManualTriggerRecordsOnlyTheButtonsFrame()
        Fresh()
        Ui.Call("MenuAdvancedManual_Click", Nothing, EventArgs.Empty)
        ' Pressed before the first frame: nothing to record.
        Ui.Call("btnTrigger_Click", Nothing, EventArgs.Empty)
        Feed(1, 2)
        Assert.Empty(Recorded())
        Assert.True(Ui.Run(Function() DirectCast(Ui.GetField("_btnTrigger"), Button).Visible))
        Ui.Call("btnTrigger_Click", Nothing, EventArgs.Empty)
        Assert.Equal({2.0}, Recorded())
        Ui.Call("MenuAdvancedManual_Click", Nothing, EventArgs.Empty)
        Assert.False(Ui.Run(Function() DirectCast(Ui.GetField("_btnTrigger"), Button).Visible))
    End Sub

    <Fact>
    Public Sub StartTriggerWaitsForItsConditionOnce()
        Fresh()
        Feed(1)
        Ui.SetField("StartTrigger", New Trigger With {.UnitValue = 5, .Condition = TriggerCondition.SameOrHigherRising})
        Feed(2, 4, 6, 3)
        Assert.Equal({1.0, 6, 3}, Recorded())
    End Sub

    <Fact>
    Public Sub RangeRecordsOnlyValuesWithinItsBounds()
        Fresh()
        Ui.SetField("MinValue", 2.0) : Ui.SetField("MaxValue", 4.0)
        Feed(1, 2, 3, 4, 5)
        Assert.Equal({2.0, 3, 4}, Recorded())
        ' Leaving the pause with the last reading out of range keeps the waiting message.
        Ui.Call("MenuPause_Click", Nothing, EventArgs.Empty)
        Ui.Call("MenuPause_Click", Nothing, EventArgs.Empty)
        Assert.True(Ui.Run(Function() DirectCast(Ui.GetField("lblWarning1"), Label).Visible))
    End Sub

    <Fact>
    Public Sub IntervalSkipsFramesUntilItHasPassed()
        Fresh()
        Ui.SetField("IntervalTrigger", TimeSpan.FromMilliseconds(700))
        Feed(1, 2)
        Assert.Equal({1.0}, Recorded())
        Assert.True(Ui.WaitFor(Function()
                                   Feed(3)
                                   Return Recorded().Length = 2
                               End Function))
        Dim Gap As TimeSpan = Ui.Run(Function() App.Data(1).DateTime - App.Data(0).DateTime)
        Assert.True(Gap >= TimeSpan.FromMilliseconds(700), Gap.ToString)
    End Sub

    <Theory>
    <InlineData(-1, 1, True)>
    <InlineData(1, -1, False)>
    Public Sub TimeRegionRecordsOnlyInsideItsWindow(ByVal StartHours As Integer, ByVal EndHours As Integer, ByVal Inside As Boolean)
        Fresh()
        ' Only the time of day counts; (+1 h, -1 h) is the window that wraps around all but now.
        Dim Hour As Func(Of Integer, Date) = Function(h) New Date(1, 1, 1) + Date.Now.AddHours(h).TimeOfDay
        Ui.SetField("StartTime", Hour(StartHours)) : Ui.SetField("EndTime", Hour(EndHours))
        Feed(1)
        Assert.Equal(If(Inside, 1, 0), Recorded().Length)
    End Sub

    <Theory>
    <InlineData("xml")>
    <InlineData("csv")>
    <InlineData("txt")>
    Public Sub FileSaveWritesTheChosenFormat(ByVal Extension As String)
        Fresh()
        Feed(1, Double.PositiveInfinity, 3)
        Dim File As String = Path.Combine(Path.GetTempPath(), "core_save_" & Guid.NewGuid.ToString("N") & "." & Extension)
        Try
            ChooseFile(File, Extension)
            Ui.Call("MenuFileSave_Click", Nothing, EventArgs.Empty)
            Dim Lines As String() = IO.File.ReadAllLines(File)
            Select Case Extension
                Case "csv" : Assert.Equal(4, Lines.Length) : Assert.StartsWith("DateTime,", Lines(0))
                Case "txt" : Assert.Equal(3, Lines.Length) : Assert.EndsWith(vbTab & "OL", Lines(1))
                Case "xml"
                    ' File > New, then File > Open of the saved log brings it back whole.
                    Dim Saved As List(Of DataStore.DataEntry) = Ui.Run(Function() App.Data.Items.ToList())
                    Ui.Call("MenuFileNew_Click", Nothing, EventArgs.Empty)
                    Assert.Empty(Recorded())
                    ChooseFile(File, Extension)
                    Ui.Call("MenuFileOpen_Click", Nothing, EventArgs.Empty)
                    Assert.Equal(Saved, Ui.Run(Function() App.Data.Items.ToList()))
                    Assert.Equal(3, Ui.Run(Function() DirectCast(Ui.GetField("_lvLog"), ListView).Items.Count))
            End Select
        Finally
            Ui.OnWindow = Nothing
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub ALogOpenedAtTheStartFillsTheUnpaintedList()
        Fresh()
        Dim Log As New DataStore
        For i As Integer = 0 To 299
            Log.AddEntry(New DataStore.DataEntry With {.DateTime = Date.Now.AddSeconds(i), .Value = i, .Range = "m", .Unit = "V", .UnitValue = i / 1000})
        Next
        Dim File As String = Path.Combine(Path.GetTempPath(), "core_open_" & Guid.NewGuid.ToString("N") & ".xml")
        Dim List As ListView = DirectCast(Ui.GetField("_lvLog"), ListView)
        Try
            Log.SaveAsXml(File)
            ' What MainForm_Shown does with a file argument, while the log is being painted as it
            ' is at the start (here: a timer asks for it again and again).
            Ui.Run(Sub()
                       Using Repaint As New Timer With {.Interval = 1}
                           AddHandler Repaint.Tick, Sub() List.Invalidate(True)
                           Repaint.Start()
                           App.Data.LoadFromXml(File)
                           Ui.Call("UpdateLabels") : Ui.Call("ResetListview")
                       End Using
                   End Sub)
            Ui.Settle()
            Assert.Equal(300, Ui.Run(Function() List.Items.Count))
            Assert.Equal("299" & App.SCul.NumberFormat.NumberDecimalSeparator & "000 mV", Text("lblMax"))
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub SelectionSaveWritesTheSelectedSpanAsTheChosenType()
        Fresh()
        Feed(1, 2, 3, 4)
        Dim File As String = Path.Combine(Path.GetTempPath(), "core_sel_" & Guid.NewGuid.ToString("N") & ".txt")
        Try
            Dim Log As ListView = DirectCast(Ui.GetField("_lvLog"), ListView)
            Ui.Run(Sub()
                       Log.SelectedIndices.Add(1) : Log.SelectedIndices.Add(2)
                   End Sub)
            ChooseFile(File, "txt")
            Ui.Call("LogContextSaveSelection_Click", Nothing, EventArgs.Empty)
            Dim Lines As String() = IO.File.ReadAllLines(File)
            Assert.Equal(2, Lines.Length)
            Assert.EndsWith(vbTab & "2 V", Lines(0))
            Ui.Call("LogContextClearSelection_Click", Nothing, EventArgs.Empty)
            Assert.Equal(0, Ui.Run(Function() Log.SelectedIndices.Count))
        Finally
            Ui.OnWindow = Nothing
            IO.File.Delete(File)
        End Try
    End Sub

    ''' <summary>
    ''' The log follows the newest reading while its end is in view, stays where the user scrolled
    ''' up to, and the context menu's Auto scroll brings the end back.
    ''' </summary>
    <Fact>
    Public Sub TheLogFollowsTheNewestReadingUntilScrolledUp()
        Fresh()
        Dim Log As ListView = DirectCast(Ui.GetField("_lvLog"), ListView)
        Dim LastInView As Func(Of Boolean) = Function() Ui.Run(Function() Log.ClientRectangle.IntersectsWith(Log.Items(Log.Items.Count - 1).Bounds))
        Feed(Enumerable.Range(1, 60).Select(Function(i) i / 10).ToArray())
        Assert.True(LastInView())
        Ui.Run(Sub() Log.EnsureVisible(0))
        Feed(7.0)
        Assert.Equal(0, Ui.Run(Function() Log.TopItem.Index))
        Assert.False(LastInView())
        Ui.Call("LogContextAutoScroll_Click", Nothing, EventArgs.Empty)
        Assert.True(LastInView())
        Feed(7.1)
        Assert.True(LastInView())
    End Sub

    <Fact>
    Public Sub AutoSaveWritesItsDesktopFileWhenSwitchedOff()
        Fresh()
        Feed(1, 2)
        Ui.Call("MenuFileAutoSave_Click", Nothing, EventArgs.Empty)
        Dim File As String = DirectCast(Ui.GetField("AutoSaveFile"), String)
        Try
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), Path.GetDirectoryName(File))
            Assert.StartsWith("ENVTool_", Path.GetFileName(File))
            Feed(3)
            Ui.Call("MenuFileAutoSave_Click", Nothing, EventArgs.Empty)
            Dim Loaded As New DataStore
            Loaded.LoadFromXml(File)
            Assert.Equal(Recorded(), Loaded.Items.Select(Function(x) x.UnitValue).ToArray())
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

End Class
