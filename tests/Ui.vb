Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program once, through App.Main on a thread of its own, and drives its main form on
''' that thread. Every other window that opens (message boxes, dialogs) is recorded in Seen as
''' "type|title|text" and closed, unless OnWindow takes it.
''' </summary>
Friend Module Ui

    Friend ReadOnly Seen As New List(Of String)
    ''' <summary>
    ''' Called on the window's thread for each new window; returning True leaves it to the test.
    ''' </summary>
    Friend OnWindow As Func(Of Form, Boolean)
    Friend ReadOnly Asm As Assembly = GetType(TelviZa.App).Assembly
    Private _Form As Form
    Private ReadOnly Handled As New HashSet(Of Form)

    Friend ReadOnly Property MainForm() As Form
        Get
            SyncLock Seen
                If _Form Is Nothing Then Start()
            End SyncLock
            Return _Form
        End Get
    End Property

    Private Sub Start()
        Dim T As New Thread(AddressOf TelviZa.App.Main) With {.IsBackground = True, .Name = "UI"}
        T.SetApartmentState(ApartmentState.STA)
        T.Start()
        Dim Found As Form = Nothing
        WaitFor(Function()
                    Found = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.FullName = "TelviZa.UI.MainForm")
                    Return Found IsNot Nothing AndAlso Found.IsHandleCreated AndAlso Found.Visible
                End Function, 60)
        If Found Is Nothing Then Throw New TimeoutException("The main form did not open.")
        _Form = Found
        _Form.Invoke(Sub()
                         Dim Watcher As New Windows.Forms.Timer With {.Interval = 50}
                         AddHandler Watcher.Tick, AddressOf Watch
                         Watcher.Start()
                     End Sub)
    End Sub

    Private Sub Watch(ByVal sender As Object, ByVal e As EventArgs)
        Dim Forms As List(Of Form)
        Try
            Forms = Application.OpenForms.Cast(Of Form).ToList()
        Catch ex As InvalidOperationException
            Return
        End Try
        For Each F As Form In Forms
            If F Is _Form OrElse Not F.Visible OrElse Handled.Contains(F) Then Continue For
            Handled.Add(F)
            F.BeginInvoke(Sub()
                              If OnWindow IsNot Nothing AndAlso OnWindow(F) Then Return
                              SyncLock Seen
                                  Seen.Add(F.GetType.Name & "|" & F.Text & "|" & MessageText(F))
                              End SyncLock
                              F.Close()
                          End Sub)
        Next
    End Sub

    ''' <summary>
    ''' The text of a message box, read from the string fields of Mono's message box form.
    ''' </summary>
    Friend Function MessageText(ByVal F As Form) As String
        Dim Texts As New List(Of String)
        For Each Field As FieldInfo In F.GetType.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
            If Field.FieldType Is GetType(String) Then
                Dim Value As String = TryCast(Field.GetValue(F), String)
                If Not String.IsNullOrEmpty(Value) Then Texts.Add(Value)
            End If
        Next
        Return String.Join("|", Texts)
    End Function

    Friend Function SeenSince(ByVal Mark As Integer) As List(Of String)
        SyncLock Seen
            Return Seen.Skip(Mark).ToList()
        End SyncLock
    End Function

    Friend Function Mark() As Integer
        SyncLock Seen
            Return Seen.Count
        End SyncLock
    End Function

    Friend Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Double = 10) As Boolean
        Dim Until As Date = Date.Now.AddSeconds(Seconds)
        Do
            If Condition() Then Return True
            If Date.Now > Until Then Return False
            Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>
    ''' Runs Action on the main form's thread and waits for it.
    ''' </summary>
    Friend Sub Run(ByVal Action As Action)
        MainForm.Invoke(Action)
    End Sub

    Friend Function Run(Of T)(ByVal Func As Func(Of T)) As T
        Return DirectCast(MainForm.Invoke(Func), T)
    End Function

    ''' <summary>
    ''' Calls a member of the main form, private ones too, on its thread.
    ''' </summary>
    Friend Function [Call](ByVal Name As String, ParamArray Args As Object()) As Object
        Dim Method As MethodInfo = MainForm.GetType.GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).First(Function(m) m.Name = Name AndAlso m.GetParameters.Length = Args.Length)
        Return Run(Function() Method.Invoke(MainForm, Args))
    End Function

    Friend Function GetField(ByVal Name As String) As Object
        Dim Field As FieldInfo = MainForm.GetType.GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic)
        Return Run(Function() Field.GetValue(MainForm))
    End Function

    Friend Sub SetField(ByVal Name As String, ByVal Value As Object)
        Dim Field As FieldInfo = MainForm.GetType.GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic)
        Run(Sub() Field.SetValue(MainForm, Value))
    End Sub

    ''' <summary>
    ''' Lets the main form's thread work off what is queued for it.
    ''' </summary>
    Friend Sub Settle(Optional ByVal Milliseconds As Integer = 200)
        Thread.Sleep(Milliseconds)
        Run(Sub() Application.DoEvents())
    End Sub

End Module
