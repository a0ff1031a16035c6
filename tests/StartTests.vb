Imports TelviZa

''' <summary>
''' The start through App.Main: the main window, a wrong switch, an error in a handler.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub MainOpensTheWindowAndAWrongSwitchShowsTheArgumentError()
        Dim Form As Form = Ui.MainForm
        ' The test host's own arguments are switches the program does not know.
        Dim Expected As String = String.Format(App.ICul, App.L("MainForm.Error.ArgumentError"),
            String.Format(App.ICul, App.L("MainForm.Error.UnknownArgument"), Environment.GetCommandLineArgs()(1)))
        Assert.True(Ui.WaitFor(Function() Ui.SeenSince(0).Any(Function(s) s.Contains(Expected))), String.Join(vbLf, Ui.SeenSince(0)))

        Dim Kinds As List(Of String) = Ui.Run(Function() Form.Controls.Cast(Of Control).Select(Function(c) c.GetType.Name).ToList())
        Assert.True(Ui.Run(Function() Form.Visible AndAlso Form.Menu.MenuItems.Count = 6))
        For Each Kind As String In {"Dummy", "Label", "Logo", "SplitContainer"}
            Assert.Contains(Kind, Kinds)
        Next
        Dim Split As SplitContainer = Ui.Run(Function() Form.Controls.OfType(Of SplitContainer).First())
        Assert.Equal("ChartControl", Ui.Run(Function() Split.Panel1.Controls(0).GetType.Name))
        Assert.Equal("BufferedListView", Ui.Run(Function() Split.Panel2.Controls(0).GetType.Name))
    End Sub

    <Fact>
    Public Sub AnExceptionInAHandlerShowsTheErrorDialogAndTheWindowStays()
        Dim Form As Form = Ui.MainForm
        Dim Mark As Integer = Ui.Mark()
        ' A paint handler of the logo fails once; the window message loop hands the fault on.
        Ui.Run(Sub()
                   Dim Logo As Control = Form.Controls.Cast(Of Control).First(Function(c) c.GetType.Name = "Logo")
                   Dim Faulty As PaintEventHandler = Nothing
                   Faulty = Sub(sender, e)
                                RemoveHandler Logo.Paint, Faulty
                                Throw New InvalidOperationException("a fault in a handler")
                            End Sub
                   AddHandler Logo.Paint, Faulty
                   Logo.Invalidate()
               End Sub)
        Assert.True(Ui.WaitFor(Function() Ui.SeenSince(Mark).Any(Function(s) s.StartsWith("ErrorDialog|"))), String.Join(vbLf, Ui.SeenSince(Mark)))
        ' Mono ends the program on a fault that comes while one is handled: wait until this one is.
        Assert.True(Ui.WaitFor(Function() Ui.Run(Function() Not Application.OpenForms.OfType(Of TelviZa.UI.ErrorDialog).Any())))
        Ui.Settle()
        Assert.True(Ui.Run(Function() Form.Visible))
    End Sub

End Class
