Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Reflection
Imports TelviZa
Imports TelviZa.Stubs

''' <summary>
''' Help > Send feedback and the error dialog's Send, through Core.Online, against the report
''' server's stand-in on 127.0.0.1, which the program reaches as its proxy. The stand-in's own
''' certificate is trusted while the tests run, if it names the host.
''' </summary>
Public Class OnlineTests
    Implements IDisposable

    Private ReadOnly Listener As TcpListener = ReportServer.Start(0)
    Private ReadOnly SavedProxy As IWebProxy = WebRequest.DefaultWebProxy

    Public Sub New()
        SyncLock ReportServer.Received
            ReportServer.Received.Clear()
        End SyncLock
        ReportServer.Reply = "200 OK"
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & CType(Listener.LocalEndpoint, IPEndPoint).Port)
        ServicePointManager.ServerCertificateValidationCallback =
            Function(s, Cert, Chain, Errors) (Errors And SslPolicyErrors.RemoteCertificateNameMismatch) = 0 AndAlso
                                             Cert.GetCertHashString() = ReportServer.Certificate.GetCertHashString()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.OnWindow = Nothing
        Listener.Stop()
        WebRequest.DefaultWebProxy = SavedProxy
        ServicePointManager.ServerCertificateValidationCallback = Nothing
        ReportServer.Reply = "200 OK"
    End Sub

    <Fact>
    Public Sub FeedbackFromTheMenuIsPostedWithTheSystemInfoAndShowsSuccess()
        Dim Text As String = "Umlauts äöü ► & a=b + c%20" & vbCrLf & "second line"
        Dim Dialog As Form = Send(Of Global.TelviZa.UI.FeedbackDialog)(AddressOf OpenFeedback, "  " & Text & "  ", App.L("FeedbackDialog.Success"))
        Stays(Dialog, False)

        Dim Got As ReportServer.Report = Reports().Single()
        Assert.Equal("POST", Got.Method)
        Assert.Equal("https://reports.example/Feedback.ashx", Got.Url)
        Dim Version As String = FileVersionInfo.GetVersionInfo(Ui.Asm.Location).FileVersion
        Assert.Equal({"Version   |" & Version, "OS        |" & OS.ToString(), "Name      |Jo Tester", "EMail     |", "Feedback  |" & Text},
                     Got.Fields.Select(Function(f) f.Key & "|" & f.Value).ToArray())
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("  " & vbCrLf & " ")>
    Public Sub EmptyFeedbackShowsNoDataSendsNothingAndStays(ByVal Feedback As String)
        Dim Dialog As Form = Send(Of Global.TelviZa.UI.FeedbackDialog)(AddressOf OpenFeedback, Feedback, App.L("FeedbackDialog.NoData"))
        Stays(Dialog, True)
        Assert.Empty(Reports())
    End Sub

    ''' <summary>
    ''' Nothing means no server listens; a text is the server's reply. A reply counts as success
    ''' when it starts with "200 OK", case ignored; any other reply is shown in the failure message.
    ''' </summary>
    <Theory>
    <InlineData(Nothing, False)>
    <InlineData("500 Internal error", False)>
    <InlineData("200 ok, thanks", True)>
    Public Sub OnlyA200OkReplyIsSuccessOtherwiseTheFailureShowsAndTheDialogStays(ByVal Reply As String, ByVal Succeeds As Boolean)
        If Reply Is Nothing Then Listener.Stop() Else ReportServer.Reply = Reply
        Dim Expected As String = If(Succeeds, App.L("FeedbackDialog.Success"), FailureHead("FeedbackDialog.Failure"))
        Dim Dialog As Form = Send(Of Global.TelviZa.UI.FeedbackDialog)(AddressOf OpenFeedback, "feedback", Expected)
        If Reply IsNot Nothing AndAlso Not Succeeds Then Assert.Contains(Ui.SeenSince(0), Function(s) s.Contains(Expected) AndAlso s.Contains(Reply))
        Stays(Dialog, Not Succeeds)
    End Sub

    ''' <summary>
    ''' An unhandled exception opens the error dialog; its Send posts the full trace.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub TheErrorDialogSendsTheTraceOrShowsTheFailureAndStays(ByVal Reachable As Boolean)
        If Not Reachable Then Listener.Stop()
        Dim Expected As String = If(Reachable, App.L("ErrorDialog.Success"), FailureHead("ErrorDialog.Failure"))
        Dim Fault As Exception = Nothing
        Try
            Throw New InvalidOperationException("a fault to report")
        Catch ex As InvalidOperationException
            Fault = ex
        End Try
        ' Mono keeps an exception thrown in a BeginInvoke callback for EndInvoke, so the fault is
        ' handed to the program's ThreadException handler as the message loop would hand it.
        Dim Dialog As Form = Send(Of Global.TelviZa.UI.ErrorDialog)(
            Sub() Ui.MainForm.BeginInvoke(New Action(Sub() Application.OnThreadException(Fault))),
            "what I did", Expected)
        Stays(Dialog, Not Reachable)
        ' Mono ends the program on a fault that comes while one is handled: wait until this one is.
        Assert.True(Ui.WaitFor(Function() Dialog.IsDisposed))
        If Not Reachable Then Return
        Dim Got As ReportServer.Report = Reports().Single()
        Assert.Equal("https://reports.example/BugReport.ashx", Got.Url)
        Dim Fields As Dictionary(Of String, String) = Got.Fields.ToDictionary(Function(f) f.Key, Function(f) f.Value)
        Assert.Equal("what I did", Fields("Feedback  "))
        Assert.StartsWith(vbCrLf & "► System.InvalidOperationException - a fault to report" & vbCrLf, Fields("Exception "))
        Assert.Contains("OnlineTests", Fields("Exception "))
    End Sub

    Private Shared Sub OpenFeedback()
        Ui.MainForm.BeginInvoke(New Action(Sub() Ui.Call("MenuHelpFeedback_Click", Nothing, EventArgs.Empty)))
    End Sub

    ''' <summary>
    ''' Runs Open, and when the dialog of type T shows: names the user, types Feedback and presses
    ''' Send. Returns the dialog once a message containing Expected was seen.
    ''' </summary>
    Private Shared Function Send(Of T As Form)(ByVal Open As Action, ByVal Feedback As String, ByVal Expected As String) As Form
        Dim Mark As Integer = Ui.Mark()
        Dim Dialog As Form = Nothing
        Ui.OnWindow = Function(F)
                          If Not TypeOf F Is T OrElse Dialog IsNot Nothing Then Return False
                          Dialog = F
                          SetText(F, "txtUser", "Jo Tester")
                          SetText(F, "txtFeedback", Feedback)
                          F.BeginInvoke(New Action(Sub() F.AcceptButton.PerformClick()))
                          Return True
                      End Function
        Open()
        Assert.True(Ui.WaitFor(Function() Ui.SeenSince(Mark).Any(Function(s) s.Contains(Expected)), 60), String.Join(vbLf, Ui.SeenSince(Mark)))
        Return Dialog
    End Function

    ''' <summary>
    ''' Whether the dialog stays open after its message; one that stays is closed here.
    ''' </summary>
    Private Shared Sub Stays(ByVal Dialog As Form, ByVal Expected As Boolean)
        If Expected Then
            Ui.Settle(500)
            Assert.True(Ui.Run(Function() Dialog.Visible))
            Ui.Run(Sub() Dialog.Close())
        Else
            Assert.True(Ui.WaitFor(Function() Ui.Run(Function() Not Dialog.Visible), 30))
        End If
    End Sub

    Private Shared Sub SetText(ByVal F As Form, ByVal Name As String, ByVal Text As String)
        DirectCast(F.GetType.GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(F), TextBox).Text = Text
    End Sub

    ''' <summary>
    ''' The failure text up to where the error goes in.
    ''' </summary>
    Private Shared Function FailureHead(ByVal Key As String) As String
        Return App.L(Key).Split({"{0}"}, StringSplitOptions.None)(0)
    End Function

    Private Shared Function Reports() As List(Of ReportServer.Report)
        SyncLock ReportServer.Received
            Return ReportServer.Received.ToList()
        End SyncLock
    End Function

End Class
