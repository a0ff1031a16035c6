' Main window of a logging tool for a measuring device. It builds its menus and layout in code and
' connects to a device over USB, serial, UDP, a simulator or a network server. Each received frame
' is shown on the LCD control, the statistics labels, the chart and the log list. Frames arrive
' through the connection events in Connection_DataRecieved, which applies pause, alert, manual,
' time-region, interval, start and range rules before adding a frame to App.Data. State is shared
' through App (Data, Device, Connection, Server, LastFrame, LastUnit) and through private trigger
' fields set by the Advanced menu dialogs. ConnectDevice and ConnectNetwork attach the handlers
' that DisconnectDevice removes, and UpdateWarnRegion alone sets the warning labels and the
' visibility of the manual trigger button.
Imports Microsoft.VisualBasic
Imports System
Imports System.Reflection
Imports System.Windows.Forms
Imports TelviZa.Core
Imports TelviZa.Devices
Imports TelviZa.Connection

Namespace UI
<Runtime.InteropServices.ComVisible(False)>
Partial Friend NotInheritable Class MainForm

	''' <summary>
	''' Interval of the auto-save Timer in milliseconds, so the store is written to disk every 10
	''' seconds while auto-save is on.
	''' </summary>
	Private Const AutoSaveInterval As Integer = 10000


	''' <summary>
	''' Warning panel states, in groups starting at &amp;H0, &amp;H10, &amp;H20 and &amp;H30; the
	''' members after each start count on implicitly, so NotConnected is 1 and BeginConnect is
	''' &amp;H11. The values are used only as Select Case labels in UpdateWarnRegion.
	''' </summary>
	Private Enum WarnState
		NoWarn = &H0
		NotConnected
		NoData
		NoDataNetwork

		Loading = &H10
		BeginConnect
		Connecting
		Processing

		TriggerIntervall = &H20
		TriggerAuto
		TriggerRange
		TriggerTimeRange

		Paused = &H30
	End Enum

	''' <summary>
	''' Target path for auto-save, set each time auto-save is switched on, so each run of the timer
	''' writes to its own timestamped file.
	''' </summary>
	Private AutoSaveFile As String
	''' <summary>
	''' Keeps the low-battery message to once per connection; Connection_Connected clears it.
	''' </summary>
	Private LowBattShown As Boolean

	''' <summary>
	''' Last result of AutoScrollEnabled, reused by lvLog_Resize and returned unchanged while the
	''' list is empty.
	''' </summary>
	Private LogAutoScroll As Boolean

	''' <summary>
	''' One-shot alert: ShowAlert sets it back to Nothing once it fires, and it never stops a frame
	''' from being recorded.
	''' </summary>
	Private AlertTrigger As Core.Trigger
	''' <summary>
	''' One-shot start condition: frames are withheld until it matches once, then it is set to
	''' Nothing and recording continues without it.
	''' </summary>
	Private StartTrigger As Core.Trigger

	''' <summary>
	''' MinValue and MaxValue both zero means the range filter is off; Connection_DataRecieved
	''' filters only while MinValue is below MaxValue.
	''' </summary>
	Private MinValue As Double
	Private MaxValue As Double

	''' <summary>
	''' When set, incoming frames only update App.LastFrame, and rows are added solely through
	''' btnTrigger.
	''' </summary>
	Private ManualTrigger As Boolean
	''' <summary>
	''' A zero TimeSpan (Nothing) means no interval; otherwise a frame is recorded only once this
	''' much time has passed since the last stored entry.
	''' </summary>
	Private IntervalTrigger As TimeSpan
	''' <summary>
	''' Only the time of day of these values is compared; Date.MinValue (Nothing) in both means no
	''' time region.
	''' </summary>
	Private StartTime, EndTime As Date

	''' <summary>
	''' HideNoData is raised while ResetListview rebuilds the list, so no-data warnings do not
	''' overwrite its progress display.
	''' </summary>
	Private Pause, HideNoData As Boolean
	''' <summary>
	''' UnsavedData drives the prompt on closing; HadSecondary makes UpdateListview recompute the
	''' columns only once, when secondary values first appear.
	''' </summary>
	Private UnsavedData, HadSecondary As Boolean

	Friend Sub New()
		' Only code from this same assembly may construct the form; any other caller gets
		' InvalidProgramException.
		If Reflection.Assembly.GetCallingAssembly IsNot Reflection.Assembly.GetExecutingAssembly Then Throw New InvalidProgramException

		'the maximum size is set to 800 x 500 because the pictures begin getting very small
		'( 800x500 is a ratio of 8:5 which is also used for the logo bitmap (144x90); the ratio must be the same to avoid disortion )
		Size = New Size(Math.Min(CInt(800 * Helper.MulX), Math.Max(Screen.PrimaryScreen.WorkingArea.Width, CInt(640 * Helper.MulX))), Math.Min(CInt(500 * Helper.MulY), Math.Max(Screen.PrimaryScreen.WorkingArea.Height, CInt(400 * Helper.MulY))))
		' Scaling is done by hand through Helper.MulX and Helper.MulY, so automatic form scaling
		' is turned off to keep it from being applied a second time.
		AutoScaleMode = AutoScaleMode.None
		DoubleBuffered = False
		Icon = Helper.DefaultIcon
		Menu = MainMenu
		Font = Helper.DefaultFont
		StartPosition = FormStartPosition.CenterScreen
		AcceptButton = btnTrigger

		'After this function call every control re-/gets its text from App.L which can also be used to 
		'switch the UI language at runtime. If a control is added to this form that displays a string 
		'(i.e. an application user interface string), add the code for setting the new control's text 
		'into this function!
		SetText()

		MenuFileNew.Shortcut = Shortcut.CtrlN
		MenuFileOpen.Shortcut = Shortcut.CtrlO
		MenuFileSave.Shortcut = Shortcut.CtrlS
		MenuFileDisableStandby.Checked = True
		MenuSeperator1.Text = "-"
		' The placeholder gives the item a submenu, so its Popup event fires;
		' MenuFileLanguage_Popup then replaces it with the real language list.
		MenuFileLanguage.MenuItems.Add("dummy")
		MenuSeperator2.Text = "-"
		MenuFileExit.Shortcut = Shortcut.AltF4
		MenuFile.MenuItems.AddRange(New MenuItem() {MenuFileNew, MenuFileOpen, MenuFileSave, MenuSeperator1, MenuFileDisableStandby, MenuFileAutoSave, MenuFileLanguage, MenuSeperator2, MenuFileExit})

		MenuSeperator3.Text = "-"
		MenuConnection.MenuItems.AddRange(New MenuItem() {MenuConnectionDevice, MenuConnectionDisConnect, MenuSeperator3, MenuConnectionConnectServer, MenuConnectionStartStopServer})

		MenuAdvanced.MenuItems.AddRange(New MenuItem() {MenuAdvancedAlert, MenuAdvancedManual, MenuAdvancedTrigger, MenuAdvancedMinMax, MenuAdvancedInterval, MenuAdvancedTimeRegion})

		MenuHelpHelp.Shortcut = Shortcut.F1
		MenuHelp.MenuItems.AddRange(New MenuItem() {MenuHelpHelp, MenuHelpFeedback, MenuHelpAbout})

		MainMenu.MenuItems.AddRange(New MenuItem() {MenuFile, MenuConnection, MenuAdvanced, MenuRemoteControl, MenuPause, MenuHelp})

		'the Lcd Dummy is initiated at the start of this function and must be stored here, even if nothing can be connected,
		'because of a bug in the .NET framework, which initiates the window bounds as 0 every time in the initialisation function
		Lcd.Location = New Point(Helper.OPadX, Helper.OPadY)
		Controls.Add(Lcd)


		' The caption and value labels are added first and placed below; each row is stacked under
		' the previous value label.
		Controls.AddRange(New Control() {lblActualText, lblActual, lblMinText, lblMin, lblMaxText, lblMax, lblAvgText, lblAvg, lblAvg1minText, lblAvg1min})

		'Used for height measures
		lblMin.Left = -1000
		' lblMin is briefly auto-sized with the fixed font and a sample text, off-screen, to
		' measure the height a value label needs before its final bounds are set.
		lblMin.AutoSize = True
		lblMin.Font = Helper.FixedFont
		lblMin.Text = "13µTest"
		Dim h1 As Integer = lblMin.Height
		lblMin.AutoSize = False

		lblActualText.AutoSize = True
		' HeightDif is how much taller fixed-font text is than a caption in the default font. For
		' example, if h1 is 20 and the caption is 15, each value label runs from 2 pixels above
		' its caption to 5 pixels below it.
		Dim HeightDif As Integer = h1 - lblActualText.Height
		lblActualText.AutoSize = True : lblActualText.Location = New Point(Helper.OPadX, Lcd.Bottom + Helper.IPadY + 2)
		' Each value label fills the space from its caption's right edge to the right edge of the
		' LCD, with right-aligned text, so the numbers line up under one another.
		lblActual.Bounds = Rectangle.FromLTRB(lblActualText.Right, lblActualText.Top - 2, Lcd.Right, lblActualText.Bottom + HeightDif)
		lblActual.Font = Helper.FixedFont
		lblActual.Text = "-.---"
		lblActual.TextAlign = ContentAlignment.MiddleRight

		lblMinText.AutoSize = True : lblMinText.Location = New Point(Helper.OPadX, lblActual.Bottom + Helper.IPadY)
		lblMin.Bounds = Rectangle.FromLTRB(lblMinText.Right, lblMinText.Top - 2, Lcd.Right, lblMinText.Bottom + HeightDif)
		lblMin.Font = Helper.FixedFont
		lblMin.Text = "-.---"
		lblMin.TextAlign = ContentAlignment.MiddleRight

		lblMaxText.AutoSize = True : lblMaxText.Location = New Point(Helper.OPadX, lblMin.Bottom + Helper.IPadY)
		lblMax.Bounds = Rectangle.FromLTRB(lblMaxText.Right, lblMaxText.Top - 2, Lcd.Right, lblMaxText.Bottom + HeightDif)
		lblMax.Font = Helper.FixedFont
		lblMax.Text = "-.---"
		lblMax.TextAlign = ContentAlignment.MiddleRight

		lblAvgText.AutoSize = True : lblAvgText.Location = New Point(Helper.OPadX, lblMax.Bottom + Helper.IPadY)
		lblAvg.Bounds = Rectangle.FromLTRB(lblAvgText.Right, lblAvgText.Top - 2, Lcd.Right, lblAvgText.Bottom + HeightDif)
		lblAvg.Font = Helper.FixedFont
		lblAvg.Text = "-.---"
		lblAvg.TextAlign = ContentAlignment.MiddleRight

		lblAvg1minText.AutoSize = True : lblAvg1minText.Location = New Point(Helper.OPadX, lblAvg.Bottom + Helper.IPadY)
		lblAvg1min.Bounds = Rectangle.FromLTRB(lblAvg1minText.Right, lblAvg1minText.Top - 2, Lcd.Right, lblAvg1minText.Bottom + HeightDif)
		lblAvg1min.Font = Helper.FixedFont
		lblAvg1min.Text = "-.---"
		lblAvg1min.TextAlign = ContentAlignment.MiddleRight

		' The logo sits below the last statistics row; MainForm_Resize hides it when it would
		' overlap the warning area.
		Logo.Location = New Point(Helper.OPadX, lblAvg1min.Bottom + Helper.IPadY)
		Controls.Add(Logo)

		Controls.AddRange(New Control() {btnTrigger, lblWarning1, lblWarning2})
		' Stays hidden until UpdateWarnRegion shows it for NoWarn while manual triggering is on.
		btnTrigger.Visible = False
		lblWarning1.Height = lblAvg1minText.Height
		lblWarning1.Font = New Font(Font, FontStyle.Bold)
		lblWarning1.ForeColor = Color.Red
		lblWarning1.TextAlign = ContentAlignment.MiddleCenter
		lblWarning2.Height = lblAvg1minText.Height
		lblWarning2.ForeColor = Color.Red
		lblWarning2.TextAlign = ContentAlignment.MiddleCenter

		scLogContainer.Anchor = ( _
		  AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right)
		' The split container takes all of the client area to the right of the LCD column and is
		' anchored on all sides, so it grows with the window.
		scLogContainer.Bounds = New Rectangle(Lcd.Right + Helper.IPadX, Helper.OPadY, ClientSize.Width - Lcd.Right - Helper.IPadX - Helper.OPadX, ClientSize.Height - Helper.OPadY * 2)
		scLogContainer.Orientation = Orientation.Horizontal
		' The top panel holds the chart and is never made smaller than its starting height.
		scLogContainer.SplitterDistance = CInt(153 * Helper.MulY)
		scLogContainer.Panel1MinSize = CInt(153 * Helper.MulY)
		scLogContainer.SplitterWidth = Helper.IPadY + 1

		Chart.Dock = DockStyle.Fill
		Chart.Form = Me
		scLogContainer.Panel1.Controls.Add(Chart)

		' A zero-width first column carries an empty cell in every row. WinForms always
		' left-aligns the first column of a ListView, so the index column that follows can then be
		' right-aligned.
		chDummy.Width = 0
		chDummy.Text = ""

		chIndex.Width = CInt(60 * Helper.MulX)
		chIndex.TextAlign = HorizontalAlignment.Right

		chTime.Width = CInt(140 * Helper.MulX)
		chTime.TextAlign = HorizontalAlignment.Right

		chValue.TextAlign = HorizontalAlignment.Right
		chValue.Width = CInt(60 * Helper.MulX)
		chUnit.Width = CInt(75 * Helper.MulX)

		chSecValue.TextAlign = HorizontalAlignment.Right
		' The secondary value and unit columns start hidden; lvLog_Resize gives them width once
		' the store contains secondary values.
		chSecValue.Width = 0
		chSecUnit.Width = 0

		lvLog.Dock = DockStyle.Fill
		lvLog.View = View.Details
		lvLog.FullRowSelect = True
		lvLog.GridLines = True
		lvLog.HideSelection = False
		lvLog.Columns.AddRange(New ColumnHeader() {chDummy, chIndex, chTime, chValue, chUnit, chSecValue, chSecUnit})
		scLogContainer.Panel2.Controls.Add(lvLog)

		Controls.Add(scLogContainer)

		lvLog.ContextMenu = LogContext
		' The clear and save entries are enabled in LogContext_Popup only while rows are selected.
		LogContext.MenuItems.AddRange(New MenuItem() {LogContextAutoScroll, New MenuItem("-"), LogContextClearSelection, LogContextSaveSelection})

		' The minimum size matches the lower bound used in the starting size above, 640 by 400
		' before scaling.
		Me.MinimumSize = New Size(CInt(640 * Helper.MulX), CInt(400 * Helper.MulY))
		' The COM port list is read once on a pool thread so that whatever work the first read of
		' Serial.ComPorts does happens off the UI thread; the result is discarded.
		Threading.ThreadPool.QueueUserWorkItem(AddressOf PreloadComPorts)
	End Sub


	Private Sub MainForm_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
		' The second warning line is anchored to the bottom of the window and the first sits 4
		' pixels above it, both as wide as the LCD.
		lblWarning2.Bounds = New Rectangle(Helper.OPadX, ClientSize.Height - Helper.OPadX - lblWarning1.Height, Lcd.Width, lblWarning1.Height)
		lblWarning1.Bounds = New Rectangle(Helper.OPadX, lblWarning2.Top - lblWarning1.Height - 4, Lcd.Width, lblWarning1.Height)

		' The trigger button covers both warning lines. Its top is 10 pixels above lblWarning1,
		' and its height h1 + h2 + 14 puts its bottom exactly at lblWarning2's bottom (10 + h1 + 4
		' + h2 from its top).
		btnTrigger.Bounds = New Rectangle(lblWarning1.Left, lblWarning1.Top - 10, lblWarning2.Width, lblWarning1.Height + lblWarning2.Height + 14)

		' The logo is hidden whenever its bottom plus padding would reach into the warning area,
		' or else past the client area.
		If lblWarning1.Visible OrElse btnTrigger.Visible Then
			Logo.Visible = (Logo.Bottom + Helper.IPadY) < btnTrigger.Top
		Else : Logo.Visible = (Logo.Bottom + Helper.IPadY) < ClientSize.Height
		End If
	End Sub

	''' <summary>
	''' Reads the command line once the window is visible, then connects to a device or a server, or
	''' loads a file.
	''' </summary>
	Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
		Dim DevName As String = String.Empty
		Dim ComSettings As String = String.Empty
		Dim ConnectWith As String = String.Empty
		Dim ConnectString As String = String.Empty
		Dim DoConnect As Boolean = False
		Dim ConnectServer As String = String.Empty

		Try
			Dim Args As String() = Environment.GetCommandLineArgs
			' Args(0) is the program path, so more than two entries means at least two real
			' arguments. A single argument is only ever treated as a file to open.
			If Args.Length > 2 Then
				Dim Index As Integer = 1

				'first argument is the application path
				While Index < Args.Length
					Select Case Args(Index).ToUpperInvariant
						Case "/DEVICE", "-DEVICE"
							' A switch that needs a value but comes last makes Args(Index + 1)
							' throw IndexOutOfRangeException, which is reported by the second
							' Catch below.
							DevName = Args(Index + 1) : Index += 2

						Case "/COMPORT", "-COMPORT"
							ComSettings = Args(Index + 1) : Index += 2

						Case "/CONNECT", "-CONNECT"
							DoConnect = True : Index += 1

						Case "/NETCONNECT", "-NETCONNECT"
							ConnectString = Args(Index + 1) : Index += 2

						Case "/NETSERVER", "-NETSERVER"
							ConnectServer = Args(Index + 1) : Index += 2

						Case "/NETCLIENT", "-NETCLIENT"
							ConnectWith = Args(Index + 1) : Index += 2

						' Any unknown switch stops parsing with an error message that names the
						' argument.
						Case Else : Throw New InvalidOperationException(String.Format(App.ICul, App.L("MainForm.Error.UnknownArgument"), Args(Index)))
					End Select
				End While

			ElseIf Args.Length = 2 AndAlso System.IO.File.Exists(Args(1)) Then
				' Errors while loading the file are swallowed, so a file that cannot be read just
				' leaves the window empty.
				Try
					App.Data.LoadFromXml(Args(1))

					Chart.Update()
					UpdateLabels()
					ResetListview()
				Catch : End Try
			End If

			' A /NETCLIENT value takes precedence: the device, port, connect and server switches
			' are then ignored and only a network client connection is made.
			If String.IsNullOrEmpty(ConnectWith) Then
				If Not String.IsNullOrEmpty(DevName) Then
					' The device name is a class name under the Devices namespace, so "/DEVICE X"
					' resolves App.NS & ".Devices.X".
					Dim DeviceType As Type = Assembly.GetExecutingAssembly.GetType(App.NS & ".Devices." & DevName)
					If DeviceType Is Nothing Then Throw New InvalidOperationException(String.Format(App.ICul, App.L("MainForm.Error.UnknownDevice"), DevName))
					'Get the public ctor that accepts an array of bytes, the type which a device will use
					Dim ctor As System.Reflection.ConstructorInfo = DeviceType.GetConstructor(System.Reflection.BindingFlags.CreateInstance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance, Nothing, CallingConventions.Any, New Type() {GetType(Byte())}, Nothing)
					' The type must have a public constructor taking a Byte array; otherwise it is
					' reported like an unknown device.
					If ctor Is Nothing Then Throw New InvalidOperationException(String.Format(App.ICul, App.L("MainForm.Error.UnknownDevice"), DevName))
					' A placeholder device is built from an empty byte array, and CheckLCD
					' switches the display to match its type.
					App.Device = ctor.Invoke(New Object() {New Byte() {}}) : CheckLCD(DeviceType.FullName)
				End If
				If DoConnect Then
					If Not String.IsNullOrEmpty(ComSettings) Then
						' A bare port name gets the device's own serial settings appended, so
						' "/COMPORT COM3" connects with "COM3," followed by
						' App.Device.ComSettings.
						ConnectDevice(ComSettings & "," & App.Device.ComSettings)
					ElseIf Not String.IsNullOrEmpty(ConnectString) Then
						ConnectDevice(ConnectString)
					Else : ConnectDevice("")
					End If
					' The warning panel is reset even if the connection failed, because
					' ConnectDevice has already set its own state.
					UpdateWarnRegion(WarnState.NoWarn, 0)
				End If
				If Not String.IsNullOrEmpty(ConnectServer) Then
					' Expects "host:port"; a value without a colon makes Elm(1) throw
					' IndexOutOfRangeException, which is reported as an argument error.
					Dim Elm As String() = ConnectServer.Split(":"c)
					App.Server = New Network.Server(Elm(0), CInt(Elm(1)))
				End If
			Else
				ConnectNetwork(ConnectWith)
			End If
		Catch ioex As InvalidOperationException
			MsgBox(String.Format(App.ICul, App.L("MainForm.Error.ArgumentError"), ioex.Message), MsgBoxStyle.Critical)
			' Returning here leaves focus where it was instead of on the log list.
			Return
		Catch ioex As IndexOutOfRangeException
			MsgBox(String.Format(App.ICul, App.L("MainForm.Error.ArgumentError"), ioex.Message), MsgBoxStyle.Critical)
			Return
		End Try
		lvLog.Focus()
	End Sub

	Private Sub Me_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
		' The default button is No, so pressing Enter on the prompt keeps the window open.
		If UnsavedData AndAlso MsgBox(App.L("MainForm.Warning.UnsavedLog"), MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
			e.Cancel = True
			Return
		End If
		' With auto-save on, the click handler's "checked" branch stops the timer, writes one last
		' save and disposes the timer.
		If MenuFileAutoSave.Checked Then MenuFileAutoSave_Click(sender, e)

		DisconnectDevice()
	End Sub


	Private Sub lvLog_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles lvLog.Resize
		' Keeps the newest row in view after a resize if the list was last found scrolled to the
		' bottom.
		If LogAutoScroll AndAlso lvLog.Items.Count > 0 Then
			lvLog.EnsureVisible(lvLog.Items.Count - 1)
		End If

		Dim Width As Integer = lvLog.ClientSize.Width
		lvLog.BeginUpdate()
		' Columns are shared out by fixed fractions, and the last visible column takes the
		' remainder so rounding never leaves a gap. At width 500 this gives 100, 200, 125 and 75.
		If App.Data Is Nothing OrElse Not App.Data.ContainsSecondary Then
			chDummy.Width = 0
			chIndex.Width = CInt(Width * 0.2)
			chTime.Width = CInt(Width * 0.4)
			chValue.Width = CInt(Width * 0.25)
			chUnit.Width = Width - (chIndex.Width + chTime.Width + chValue.Width)
			chSecValue.Width = 0
			chSecUnit.Width = 0
		Else
			chDummy.Width = 0
			chIndex.Width = CInt(Width * 0.2)
			chTime.Width = CInt(Width * 0.3)
			chValue.Width = CInt(Width * 0.15)
			chUnit.Width = CInt(Width * 0.1)
			chSecValue.Width = CInt(Width * 0.15)
			chSecUnit.Width = Width - (chIndex.Width + chTime.Width + chValue.Width + chUnit.Width + chSecValue.Width)
		End If
		lvLog.EndUpdate()
	End Sub


	''' <summary>
	''' Sets every user-visible string from App.L. It runs once from the constructor and again after
	''' each language change, so any new control with text needs its line here.
	''' </summary>
	Private Sub SetText()
		'MainForm
		If App.Connection IsNot Nothing Then
			Me.Text = "TelviZa ENV Tool - " & App.L("MainForm.ConnectedWith") & App.Device.Model
		Else : Me.Text = "TelviZa ENV Tool - " & App.L("MainForm.NotConnected")
		End If
		'MenuFile
		MenuFile.Text = App.L("MainForm.Menu.File")
		MenuFileNew.Text = App.L("MainForm.Menu.FileNew")
		MenuFileOpen.Text = App.L("MainForm.Menu.FileOpen")
		MenuFileSave.Text = App.L("MainForm.Menu.FileSave")
		MenuFileDisableStandby.Text = App.L("MainForm.Menu.FileDisableStandby")
		MenuFileAutoSave.Text = App.L("MainForm.Menu.FileAutoSave")
		MenuFileLanguage.Text = App.L("MainForm.Menu.FileLanguage")
		MenuFileExit.Text = App.L("MainForm.Menu.FileExit")
		'MenuConnection
		MenuConnection.Text = App.L("MainForm.Menu.Connection")
		' Underscores in the model name are shown as spaces, so a model "A_B" is listed as "A B".
		MenuConnectionDevice.Text = String.Format(App.ICul, App.L("MainForm.Menu.ConnectionDevice"), App.Device.Model.Replace("_"c, " "c))
		MenuConnectionDisConnect.Text = App.L("MainForm.Menu.ConnectionUsb")
		MenuConnectionConnectServer.Text = App.L("MainForm.Menu.ConnectionConnectServer")
		MenuConnectionStartStopServer.Text = App.L("MainForm.Menu.ConnectionServer")
		'MenuAdvanced
		MenuAdvanced.Text = App.L("MainForm.Menu.Advanced")
		MenuAdvancedManual.Text = App.L("MainForm.Menu.AdvancedManual")
		MenuAdvancedAlert.Text = App.L("MainForm.Menu.AdvancedAlert")
		MenuAdvancedTrigger.Text = App.L("MainForm.Menu.AdvancedTrigger")
		MenuAdvancedMinMax.Text = App.L("MainForm.Menu.AdvancedRange")
		MenuAdvancedInterval.Text = App.L("MainForm.Menu.AdvancedInterval")
		MenuAdvancedTimeRegion.Text = App.L("MainForm.Menu.AdvancedRegion")
		MenuPause.Text = App.L("MainForm.Menu.Pause")
		MenuRemoteControl.Text = App.L("MainForm.Menu.RemoteControl")
		'MenuHelp
		MenuHelp.Text = App.L("MainForm.Menu.Help")
		MenuHelpHelp.Text = App.L("MainForm.Menu.HelpHelp")
		MenuHelpFeedback.Text = App.L("MainForm.Menu.HelpSendFeedback")
		MenuHelpAbout.Text = App.L("MainForm.Menu.HelpAbout")

		lblActualText.Text = App.L("MainForm.Info.Actual")
		lblMinText.Text = App.L("MainForm.Info.Min")
		lblMaxText.Text = App.L("MainForm.Info.Max")
		lblAvgText.Text = App.L("MainForm.Info.Avg")
		lblAvg1minText.Text = App.L("MainForm.Info.Avg1Min")

		' Each call sets the panel to the not-connected message, including calls after a language
		' change.
		UpdateWarnRegion(WarnState.NotConnected, 0)
		btnTrigger.Text = App.L("MainForm.ManualTrigger")

		chIndex.Text = App.L("MainForm.Log.Index")
		chTime.Text = App.L("MainForm.Log.Time")
		chValue.Text = App.L("MainForm.Log.Value")
		chUnit.Text = App.L("MainForm.Log.Unit")
		' The secondary columns reuse the same captions as the primary value and unit columns.
		chSecValue.Text = App.L("MainForm.Log.Value")
		chSecUnit.Text = App.L("MainForm.Log.Unit")

		' The LCD and the chart set their own strings.
		Lcd.SetText()
		Chart.SetText()

		LogContextAutoScroll.Text = App.L("MainForm.Log.AutoScroll")
		LogContextClearSelection.Text = App.L("MainForm.Log.ClearSelection")
		LogContextSaveSelection.Text = App.L("MainForm.Log.SaveSelected")
	End Sub


	Private Sub btnTrigger_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTrigger.Click
		' Before the first frame there is nothing to record.
		If App.LastFrame Is Nothing Then Return
		' Records the most recent received frame as a new entry; this is the only way rows are
		' added while manual triggering is on.
		App.Data.AddEntry(App.LastFrame)
		UpdateListview(App.LastFrame)
		Chart.Update()
		' Connected network clients are told about the new entry.
		If App.Server IsNot Nothing Then App.Server.SendUpdate()
	End Sub


	Private Sub Chart_DetailsViewChanged(ByVal sender As Object, ByVal e As DetailsViewChangedEventArgs) Handles Chart.DetailsViewChanged
		' A negative index means the chart has no detail range, so the selection is dropped and
		' the list jumps to the newest row.
		If e.StartIndex < 0 OrElse e.EndIndex < 0 Then
			lvLog.SelectedIndices.Clear()
			lvLog.EnsureVisible(lvLog.Items.Count - 1)
		Else
			lvLog.BeginUpdate()
			lvLog.SelectedIndices.Clear()
			' The range is clamped to the rows that exist. A range of 5 to 9 over a 7-row list
			' selects rows 5 and 6.
			For i As Integer = Math.Max(0, e.StartIndex) To Math.Min(e.EndIndex, lvLog.Items.Count - 1)
				lvLog.SelectedIndices.Add(i)
			Next
			lvLog.EndUpdate()
			' Scrolling to the first row before the range end makes the final position depend only
			' on the range end, not on wherever the list was scrolled before.
			lvLog.EnsureVisible(0)
			lvLog.EnsureVisible(Math.Min(e.EndIndex, lvLog.Items.Count - 1))
		End If
	End Sub

	Private Sub AutoSaveTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles AutoSaveTimer.Tick
		' Each tick rewrites the whole store into the same auto-save file, replacing the previous
		' copy.
		If App.Data IsNot Nothing Then App.Data.SaveAsXml(AutoSaveFile)
	End Sub


	Private Sub Connection_Connected(ByVal sender As Object, ByVal e As EventArgs)
		' Lets the low-battery message appear once again for the new connection.
		LowBattShown = False
		UpdateWarnRegion(WarnState.NoWarn, 0)
		Me.Text = "TelviZa ENV Tool - " & App.L("MainForm.ConnectedWith") & " " & App.Connection.DeviceName
	End Sub

	''' <summary>
	''' Runs for every frame from the connection. The display is always updated, and the frame is
	''' then put through each recording rule in turn; any rule that withholds it returns early.
	''' </summary>
	Private Sub Connection_DataRecieved(ByVal sender As Object, ByVal e As DataRecievedEventArgs)
		UnsavedData = True
		Dim DidShowData As Boolean = False

		' CheckFrameUnit returns False on a change of unit and has then started a new store, so
		' the first frame in the new unit is shown nowhere and not recorded.
		CheckLCD(e.Data.GetType.FullName) : If Not CheckFrameUnit(e.Data.Primary.Unit) Then Return

		UpdateLabels(e.Data)
		Lcd.Data = e.Data

		' The battery warning is shown at most once until the next Connected event.
		If e.Data.Batt AndAlso Not LowBattShown Then
			LowBattShown = True : Helper.ShowExclaimation(String.Format(App.SCul, App.L("MainForm.Warning.BattEmpty"), Date.Now))
		End If

		' Pause stops recording only; the labels and LCD above keep updating.
		If Pause Then Return

		' The alert compares the previous frame's value with this one, so it needs at least one
		' earlier frame and is checked before the manual and filter rules.
		If App.LastFrame IsNot Nothing AndAlso AlertTrigger IsNot Nothing Then
			If AlertTrigger.Check(App.LastFrame.Primary.UnitValue, e.Data.Primary.UnitValue) Then ShowAlert(e.Data)
		End If

		' In manual mode the frame is only kept as the candidate for btnTrigger.
		If ManualTrigger Then App.LastFrame = e.Data : Return

		If StartTime <> Date.MinValue OrElse EndTime <> Date.MinValue Then
			Dim NowDate As Date = Date.Now
			' Only the time of day matters, so the current time is moved to 1/1/0001 to compare it
			' with the stored start and end.
			Dim Now As Date = New Date(1, 1, 1, NowDate.Hour, NowDate.Minute, NowDate.Second)
			Dim Start As Date = StartTime
			Dim [End] As Date = EndTime

			' An end earlier than the start means the window runs past midnight. With 22:00 to
			' 06:00, 23:00 is checked against 22:00 to 23:59:59.999, 03:00 against 00:00 to 06:00,
			' and 12:00 falls outside both.
			If EndTime < StartTime Then
				If Now > EndTime Then
					[End] = New Date(1, 1, 1, 23, 59, 59, 999)
				ElseIf Now < StartTime Then : Start = New Date(1, 1, 1, 0, 0, 0, 0)
				End If
			End If

			If Now < Start OrElse Now > [End] Then
				' Every early return still stores the frame as LastFrame, so the next alert or
				' start-trigger comparison uses the newest value.
				App.LastFrame = e.Data
				UpdateWarnRegion(WarnState.TriggerTimeRange, 0)
				Return
			End If

			' A frame let through by the time or interval rule skips the NoWarn reset at the end,
			' so the trigger message already on screen stays up.
			DidShowData = True
		End If

		' The interval rule needs a stored entry to measure from, so the first frame is always
		' recorded. With a 30-second interval and a last entry at 10:00:00, frames before 10:00:30
		' are withheld.
		If IntervalTrigger <> Nothing AndAlso App.Data.Count > 0 Then
			App.LastFrame = e.Data
			UpdateWarnRegion(WarnState.TriggerIntervall, 0)
			Dim LastEntry As Core.DataStore.DataEntry = App.Data(App.Data.Count - 1)
			If (LastEntry.DateTime + IntervalTrigger) > Date.Now Then Return
			DidShowData = True
		End If

		If App.LastFrame IsNot Nothing AndAlso StartTrigger IsNot Nothing Then
			' The start trigger also compares the previous and current values; once it matches, it
			' is set to Nothing and no longer filters.
			If StartTrigger.Check(App.LastFrame.Primary.UnitValue, e.Data.Primary.UnitValue) Then
				StartTrigger = Nothing
			Else
				App.LastFrame = e.Data
				UpdateWarnRegion(WarnState.TriggerAuto, 0)
				Return
			End If
		End If

		' Out-of-range frames are withheld only while MinValue is below MaxValue. With 1 to 5, a
		' reading of 6.2 is not recorded.
		If MinValue < MaxValue AndAlso (e.Data.Primary.UnitValue > MaxValue OrElse e.Data.Primary.UnitValue < MinValue) Then
			App.LastFrame = e.Data
			UpdateWarnRegion(WarnState.TriggerRange, 0)
			Return
		End If

		' A frame that passed every rule is stored, listed and charted, in that order.
		App.LastFrame = e.Data
		App.Data.AddEntry(e.Data)
		UpdateListview(e.Data)
		Chart.Update()

		If Not DidShowData Then UpdateWarnRegion(WarnState.NoWarn, 0)

		If App.Server IsNot Nothing Then App.Server.SendUpdate()
	End Sub

	''' <summary>
	''' Replaces the whole store with one sent by the connection. The store must contain at least
	''' one entry, since its last entry sets the unit.
	''' </summary>
	Private Sub Connection_StoreRecieved(ByVal sender As Object, ByVal e As StoreRecievedEventArgs)
		UnsavedData = True
		App.Data = e.Data
		App.LastUnit = e.Data(e.Data.Count - 1).Unit
		' The chart is told to redraw fully because its data was replaced rather than appended to.
		Chart.ForceRedraw = True

		Chart.Update()
		ResetListview()
	End Sub

	Private Sub Connection_PacketLost(ByVal sender As Object, ByVal e As PacketLostEventArgs)
		Helper.ShowExclaimation(String.Format(App.ICul, App.L("MainForm.PacketLoss"), e.Missing))
	End Sub

	Private Sub Connection_Disconnected(ByVal sender As Object, ByVal e As EventArgs)
		Lcd.Data = Nothing
		lblActual.Text = "-.---"
		UpdateWarnRegion(WarnState.NotConnected, 0)
		' With a server running, the start/stop handler's stop branch disposes it, so clients are
		' dropped along with the device.
		If App.Server IsNot Nothing Then MenuConnectionStartStopServer_Click(sender, e)
		' Disposal errors for an object that is already disposed or gone are ignored, any other
		' exception is rethrown, and App.Connection is cleared in every case.
		If App.Connection IsNot Nothing Then
			Try
				If App.Connection.IsConnected Then App.Connection.Disconnect()
				App.Connection.Dispose()
			Catch ex As ObjectDisposedException
			Catch ex As NullReferenceException
			Catch : Throw
			Finally
				App.Connection = Nothing
			End Try
		End If
		Me.Text = "TelviZa ENV Tool - " & App.L("MainForm.NotConnected")
	End Sub

	Private Sub Connection_NoDataReceived(ByVal sender As Object, ByVal e As EventArgs)
		' Suppressed while ResetListview is rebuilding the list, so its progress message is not
		' overwritten.
		If HideNoData Then Return

		lblActual.Text = "-.---"
		' Network connections and local devices get different no-data messages.
		If TypeOf App.Connection Is Connection.Network Then
			UpdateWarnRegion(WarnState.NoDataNetwork, 0)
		Else : UpdateWarnRegion(WarnState.NoData, 0)
		End If
		lblWarning1.Visible = True
		lblWarning2.Visible = True
	End Sub

	Private Sub Connection_ProgressChanged(ByVal Sender As Object, ByVal e As Network.ProgressEventArgs)
		' The Static value persists between calls. CInt rounds to the nearest whole number, so
		' progress of 12.3 and 12.4 both give 12 and cause only one redraw.
		Static ShownProcent As Integer
		Dim Percent As Integer = CInt(e.Percent)
		If ShownProcent <> Percent Then
			UpdateWarnRegion(WarnState.Connecting, Percent)
			ShownProcent = Percent
		End If
	End Sub


	Private Sub MenuFileNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileNew.Click
		If MenuFileAutoSave.Checked Then
			' Turning auto-save off and on again saves the old log to its file and starts a new
			' timestamped file for the new log.
			MenuFileAutoSave_Click(sender, e) : MenuFileAutoSave_Click(sender, e)
		End If

		UnsavedData = False : HadSecondary = False
		App.Data.Clear()

		lblActual.Text = "-.---"
		lblMin.Text = "-.---"
		lblMax.Text = "-.---"
		lblAvg.Text = "-.---"
		lblAvg1min.Text = "-.---"
		Chart.Update()
		lvLog.Items.Clear()
		' Recomputes the column layout for the emptied store.
		lvLog_Resize(sender, e)
	End Sub

	Private Sub MenuFileOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileOpen.Click
		Using DLG As New OpenFileDialog
			DLG.Filter = OpenFilter() : DLG.FilterIndex = 1
			If DLG.ShowDialog() = DialogResult.OK Then
				' An open connection is closed first, so live frames do not mix with the loaded
				' data.
				If App.Connection IsNot Nothing Then MenuConnectionDisConnect_Click(sender, e)
				UpdateWarnRegion(WarnState.Loading, 0)
				' Only the first filter entry (XML) loads anything; any other choice still
				' refreshes the chart, labels and list.
				Select Case DLG.FilterIndex
					Case 1 : App.Data.LoadFromXml(DLG.FileName)
				End Select
				Chart.Update() : UpdateLabels() : ResetListview()
			End If
		End Using
	End Sub

	Private Sub MenuFileSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileSave.Click
		Using DLG As New SaveFileDialog
			DLG.Filter = SaveFilter() : DLG.FilterIndex = 1
			If DLG.ShowDialog() = DialogResult.OK Then
				' The filter index follows the order of SaveFilter's list: 1 XML, 2 CSV, 3 text.
				Select Case DLG.FilterIndex
					Case 1 : App.Data.SaveAsXml(DLG.FileName)
					Case 2 : App.Data.SaveAsCsv(DLG.FileName)
					Case 3 : App.Data.SaveAsTxt(DLG.FileName)
					Case Else : Throw New Exception("Whoops! Unsupported file type selected!")
				End Select
				' Only a completed save clears the unsaved flag; cancelling the dialog leaves it
				' set.
				UnsavedData = False
			End If
		End Using
	End Sub


	Private Sub MenuFileDisableStandby_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileDisableStandby.Click
		MenuFileDisableStandby.Checked = Not MenuFileDisableStandby.Checked
		' Standby is prevented only while a connection is up; see ApplyStandbySetting.
		ApplyStandbySetting()
	End Sub


	''' <summary>
	''' Toggles auto-save. Checked is read before it is flipped at the end, so the first branch is
	''' the switch-off path.
	''' </summary>
	Private Sub MenuFileAutoSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileAutoSave.Click
		If MenuFileAutoSave.Checked Then
			AutoSaveTimer.Enabled = False
			' A final save runs before the timer is disposed, so data since the last tick is not
			' lost.
			AutoSaveTimer_Tick(sender, e)
			AutoSaveTimer.Dispose()
		Else
			' A fresh file name with the date and time to the second is used each time auto-save
			' is switched on, on the user's desktop.
			AutoSaveFile = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "ENVTool_" & Date.Now.ToString("yyyy_MM_dd_HH_mm_ss") & ".xml")
			' AutoSaveTimer's Tick is wired with Handles, so assigning a new Timer to it
			' re-attaches AutoSaveTimer_Tick automatically.
			AutoSaveTimer = New Timer
			AutoSaveTimer.Interval = AutoSaveInterval
			AutoSaveTimer.Enabled = True
		End If
		MenuFileAutoSave.Checked = Not MenuFileAutoSave.Checked
	End Sub


	Private Sub MenuFileLanguage_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileLanguage.Popup
		' Dispose takes each item out of MenuItems, so a copy is walked.
		For Each MenuItem As MenuItem In MenuFileLanguage.MenuItems.Cast(Of MenuItem).ToArray()
			If MenuItem Is Nothing Then Continue For
			RemoveHandler MenuItem.Click, AddressOf MenuFileLanguageItem_Click
			MenuItem.Dispose()
		Next
		MenuFileLanguage.MenuItems.Clear()

		' An empty language code stands for English and is listed as "en"; the current language
		' gets a check mark.
		For Each Language As String In App.L.Languages
			If Language = "" Then Language = "en"
			Dim MenuItem As New MenuItem
			MenuItem.Text = Language & " (" & System.Globalization.CultureInfo.GetCultureInfo(Language).DisplayName & ")"
			If App.L.Language = Language Then MenuItem.Checked = True
			AddHandler MenuItem.Click, AddressOf MenuFileLanguageItem_Click
			MenuFileLanguage.MenuItems.Add(MenuItem)
		Next
	End Sub

	Private Sub MenuFileLanguageItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		' The language code is taken from the first two characters of the item text, so "de
		' (German)" gives "de"; this relies on every code being two letters.
		Dim NewLanguage As String = DirectCast(sender, MenuItem).Text.Substring(0, 2)
		App.L.Language = NewLanguage
		SetText()
	End Sub

	Private Sub MenuFileExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileExit.Click
		Application.Exit()
	End Sub


	Private Sub MenuConnection_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnection.Popup
		' The menu reflects the current state each time it opens, since connection and server can
		' change from many places.
		Dim IsConnected As Boolean = (App.Connection IsNot Nothing)
		Dim IsServerRunning As Boolean = (App.Server IsNot Nothing)

		MenuConnectionDevice.Enabled = Not IsConnected
		MenuConnectionDevice.Text = String.Format(App.ICul, App.L("MainForm.Menu.ConnectionDevice"), App.Device.Model.Replace("_"c, " "c))
		If IsConnected Then
			MenuConnectionDisConnect.Text = App.L("MainForm.Menu.ConnectionDisconnect")
		Else : MenuConnectionDisConnect.Text = App.L("MainForm.Menu.ConnectionConnect")
		End If
		' Disconnecting is blocked while a server is running on the connection.
		MenuConnectionDisConnect.Enabled = Not (IsConnected AndAlso IsServerRunning)
		' A serial-capable device gets a placeholder child so the item opens as a submenu whose
		' Popup lists the ports. Without children, clicking it raises Click, which is used to
		' disconnect or to connect directly.
		If (App.Device.Connection And ConnectionType.Serial) <> 0 Then
			MenuConnectionDisConnect.MenuItems.Clear()
			MenuConnectionDisConnect.MenuItems.Add("dummy")
		Else : MenuConnectionDisConnect.MenuItems.Clear()
		End If
		' While connected there are no children, so a click on the item disconnects.
		If App.Connection IsNot Nothing Then MenuConnectionDisConnect.MenuItems.Clear()
		MenuConnectionConnectServer.Enabled = Not IsConnected
		If IsServerRunning Then
			MenuConnectionStartStopServer.Text = String.Format(App.SCul, App.L("MainForm.Menu.ConnectionCloseServer"), App.Server.ClientCount)
		Else : MenuConnectionStartStopServer.Text = App.L("MainForm.Menu.ConnectionServer")
		End If
		' A server can only be started for a local device connection, not for a network client
		' connection.
		MenuConnectionStartStopServer.Enabled = IsConnected AndAlso Not TypeOf App.Connection Is Connection.Network
	End Sub

	Private Sub MenuConnectionDevice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionDevice.Click
		Using dlg As New DeviceDialog
			dlg.Device = App.Device
			If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
				' A new device type may need a different LCD control, so CheckLCD runs after each
				' change.
				App.Device = dlg.Device : CheckLCD(dlg.Device.GetType.FullName)
			End If
		End Using
	End Sub

	Private Sub MenuConnectionDisConnect_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionDisConnect.Popup
		' The submenu lists USB and LAN entries if the device supports them, followed by every COM
		' port; once connected it is emptied so the item acts as a plain click.
		If ((App.Device.Connection And ConnectionType.Serial) <> 0) AndAlso (App.Connection Is Nothing) Then
			MenuConnectionDisConnect.MenuItems.Clear()
			If (App.Device.Connection And ConnectionType.UsbHid) <> 0 Then
				MenuConnectionDisConnect.MenuItems.Add(New MenuItem("USB", AddressOf MenuConnectionConnectItem_Click))
			End If
			If (App.Device.Connection And ConnectionType.UdpNetwork) <> 0 Then
				MenuConnectionDisConnect.MenuItems.Add(New MenuItem("LAN…", AddressOf MenuConnectionConnectItem_Click))
			End If
			For Each PortName As String In Serial.ComPorts
				' A port with an empty description in brackets, such as "COM3 ()", is shown as
				' "COM3".
				If PortName.EndsWith(" ()", StringComparison.Ordinal) Then
					PortName = PortName.Substring(0, PortName.Length - 3)
				End If
				MenuConnectionDisConnect.MenuItems.Add(New MenuItem(PortName, AddressOf MenuConnectionConnectItem_Click))
			Next

			' With nothing to offer, a disabled note is shown so the submenu is not empty.
			If MenuConnectionDisConnect.MenuItems.Count = 0 Then
				Dim SerialID As New MenuItem
				SerialID.Text = App.L("MainForm.Menu.ConnectionRs232NotFound")
				SerialID.Enabled = False
				MenuConnectionDisConnect.MenuItems.Add(SerialID)
			End If
		Else : MenuConnectionDisConnect.MenuItems.Clear()
		End If
	End Sub

	Private Sub MenuConnectionConnectItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		' A new connection starts a new auto-save file, as in MenuFileNew_Click.
		If MenuFileAutoSave.Checked Then
			MenuFileAutoSave_Click(sender, e) : MenuFileAutoSave_Click(sender, e)
		End If
		Dim ComPort As String = DirectCast(sender, MenuItem).Text
		' The description after the port name is cut off, so "COM3 (USB Serial)" becomes "COM3".
		If ComPort.Contains("(") Then ComPort = ComPort.Substring(0, ComPort.IndexOf(" (", StringComparison.Ordinal))

		If ComPort = "USB" Then
			ConnectDevice("")
		ElseIf ComPort = "LAN…" Then
			Using dlg As New NetworkDialog()
				dlg.Settings = App.Device.LanSettings
				If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then ConnectDevice(dlg.Settings)
			End Using
		Else : ConnectDevice(ComPort & "," & App.Device.ComSettings)
		End If
	End Sub

	Private Sub MenuConnectionDisConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionDisConnect.Click
		Dim IsConnected As Boolean = (App.Connection IsNot Nothing)
		If IsConnected Then
			' The remote control menu is hidden again after the device is disconnected.
			DisconnectDevice() : MenuRemoteControl.Visible = False
		ElseIf (App.Device.Connection = ConnectionType.UsbHid) Then
			ConnectDevice("")
		ElseIf (App.Device.Connection = ConnectionType.Serial) OrElse (App.Device.Connection = ConnectionType.UdpNetwork) Then
		ElseIf (App.Device.Connection = ConnectionType.Simulator) Then
			ConnectDevice("")
		End If
	End Sub

	Private Sub MenuConnectionConnectServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionConnectServer.Click
		Using Dialog As New ConnectServerDialog
			If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
				UpdateWarnRegion(WarnState.BeginConnect, 0)
				' The network client gets the chosen interface and port as a single "ip:port"
				' string.
				ConnectNetwork(Dialog.IFaceIP & ":" & Dialog.Port.ToString(App.ICul))
			End If
		End Using
	End Sub

	Private Sub MenuConnectionStartStopServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionStartStopServer.Click
		If App.Server Is Nothing Then
			' Errors from the dialog or from opening the server are shown, and the server stays
			' unset.
			Try
				Using Dialog As New StartServerDialog
					If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
						App.Server = New Network.Server(Dialog.IFaceIP, Dialog.Port)
					End If
				End Using
			Catch ex As Exception
				MsgBox(App.L("MainForm.Menu.ConnectionServerError") & vbNewLine & ex.Message, MsgBoxStyle.Critical)
			End Try
			' Warns if any recording rule is active, since the server then sees only the filtered
			' frames.
			CheckServerWithTrigger()
		Else
			Try
				' Errors while closing the server are ignored so that the field is always cleared.
				App.Server.Dispose()
			Catch : End Try
			App.Server = Nothing
		End If
	End Sub


	Private Sub MenuAdvanced_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvanced.Popup
		' Check marks are worked out from the live fields, so they stay right after one-shot
		' triggers clear themselves.
		MenuAdvancedAlert.Checked = (AlertTrigger IsNot Nothing)
		MenuAdvancedManual.Checked = ManualTrigger
		MenuAdvancedTrigger.Checked = (StartTrigger IsNot Nothing)
		MenuAdvancedMinMax.Checked = (MinValue <> MaxValue)
		MenuAdvancedInterval.Checked = (IntervalTrigger <> Nothing)
		' For a Date, Nothing is Date.MinValue, the same "unset" value tested in
		' Connection_DataRecieved.
		MenuAdvancedTimeRegion.Checked = (StartTime <> Nothing)
	End Sub

	Private Sub MenuAdvancedAlert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedAlert.Click
		' A checked item is switched off directly; an unchecked one opens the dialog with the
		' current setting, and Cancel keeps that setting.
		If MenuAdvancedAlert.Checked Then
			AlertTrigger = Nothing
		Else
			Using Dialog As New AlertDialog
				Dialog.Trigger = AlertTrigger
				If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
					AlertTrigger = Dialog.Trigger
				End If
			End Using
		End If
	End Sub

	Private Sub MenuAdvancedManual_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedManual.Click
		' NoWarn also shows or hides the trigger button according to the new ManualTrigger value.
		ManualTrigger = Not ManualTrigger : UpdateWarnRegion(WarnState.NoWarn, 0)
		CheckServerWithTrigger()
	End Sub

	Private Sub MenuAdvancedTrigger_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedTrigger.Click
		If MenuAdvancedTrigger.Checked Then
			StartTrigger = Nothing
		Else
			Using Dialog As New TriggerDialog
				Dialog.Trigger = StartTrigger
				If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
					StartTrigger = Dialog.Trigger
				End If
			End Using
			CheckServerWithTrigger()
		End If
	End Sub

	Private Sub MenuAdvancedMinMax_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedMinMax.Click
		If MenuAdvancedMinMax.Checked Then
			' Both zero turns the range filter off, as MinValue is then no longer below MaxValue.
			MinValue = 0 : MaxValue = 0
		Else
			Using Dialog As New RangeDialog
				Dialog.MinValue = MinValue : Dialog.MaxValue = MaxValue
				If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
					MinValue = Dialog.MinValue : MaxValue = Dialog.MaxValue
				End If
			End Using
			CheckServerWithTrigger()
		End If
	End Sub

	Private Sub MenuAdvancedInterval_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedInterval.Click
		If MenuAdvancedInterval.Checked Then
			IntervalTrigger = Nothing
		Else
			Using Dialog As New IntervalDialog
				Dialog.Trigger = IntervalTrigger
				If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
					IntervalTrigger = Dialog.Trigger
				End If
			End Using
			CheckServerWithTrigger()
		End If
	End Sub

	Private Sub MenuAdvancedTimeRegion_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedTimeRegion.Click
		If MenuAdvancedTimeRegion.Checked Then
			' Both are set back to Date.MinValue, which turns the time region off.
			StartTime = Nothing : EndTime = Nothing
		Else
			Using Dialog As New TimeRegionDialog
				Dialog.StartTime = StartTime
				Dialog.EndTime = EndTime
				If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
					StartTime = Dialog.StartTime
					EndTime = Dialog.EndTime
				End If
			End Using
			CheckServerWithTrigger()
		End If
	End Sub

	Private Sub MenuPause_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuPause.Click
		' Only recording is paused; the display keeps updating while the warning panel shows the
		' paused message.
		Pause = Not Pause
		If Pause Then
			UpdateWarnRegion(WarnState.Paused, 0)
		Else : UpdateWarnRegion(WarnState.NoWarn, 0)
		End If
	End Sub


	Private Sub MenuHelpHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuHelpHelp.Click
		' The help window is modeless and is not disposed here.
		Dim HForm As New HelpForm : HForm.Show()
	End Sub

	Private Sub MenuHelpFeedback_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuHelpFeedback.Click
		Using dlg As New FeedbackDialog
			dlg.ShowDialog()
		End Using
	End Sub

	Private Sub MenuHelpAbout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuHelpAbout.Click
		Using frm As New AboutForm
			frm.ShowDialog()
		End Using
	End Sub


	Private Sub LogContext_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles LogContext.Popup
		' The auto-scroll check shows whether the list is currently scrolled to the bottom.
		LogContextAutoScroll.Checked = AutoScrollEnabled()
		LogContextClearSelection.Enabled = (lvLog.SelectedIndices.Count > 0)
		LogContextSaveSelection.Enabled = (lvLog.SelectedIndices.Count > 0)
	End Sub

	Private Sub LogContextAutoScroll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LogContextAutoScroll.Click
		' Scrolling to the last row is enough to turn auto-scroll on, since AutoScrollEnabled then
		' finds the list at the bottom.
		If lvLog.Items.Count > 0 Then lvLog.EnsureVisible(lvLog.Items.Count - 1)
	End Sub

	Private Sub LogContextClearSelection_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LogContextClearSelection.Click
		lvLog.SelectedIndices.Clear()
	End Sub

	Private Sub LogContextSaveSelection_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LogContextSaveSelection.Click
		' The first and last selected rows mark a single range, so any gaps are included: a
		' selection of 2, 5 and 9 saves rows 2 to 9. The menu item is enabled only when something
		' is selected, so index 0 exists.
		Dim Store As Core.DataStore = App.Data.GetRegionData(lvLog.SelectedIndices(0), lvLog.SelectedIndices(lvLog.SelectedIndices.Count - 1))

		Using DLG As New SaveFileDialog
			' CSV (the second entry) is preselected for saving a selection.
			DLG.Filter = SaveFilter() : DLG.FilterIndex = 2
			If DLG.ShowDialog() = DialogResult.OK Then
				Select Case DLG.FilterIndex
					Case 1 : Store.SaveAsXml(DLG.FileName)
					Case 2 : Store.SaveAsCsv(DLG.FileName)
					Case 3 : Store.SaveAsTxt(DLG.FileName)
					Case Else : Throw New Exception("Whoops! Unsupported file type selected!")
				End Select
			End If
		End Using
	End Sub


	Private Sub PreloadComPorts()
		' Only the read matters; its result is not used.
		Dim Ignore As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Serial.ComPorts
	End Sub

	Private Sub CheckServerWithTrigger()
		If App.Server IsNot Nothing Then
			' Returns silently when no rule that withholds frames is set. The alert trigger is not
			' checked, since it never withholds frames.
			If Not ManualTrigger AndAlso StartTrigger Is Nothing AndAlso MinValue = MaxValue AndAlso IntervalTrigger = Nothing AndAlso StartTime = Nothing Then Return
			Helper.ShowExclaimation(App.L("MainForm.Warning.ServerWithTrigger"))
		End If
	End Sub


	Private Sub ShowAlert(ByVal Frame As Devices.Device)
		' The alert is cleared before the message is shown, so it fires once per setup.
		AlertTrigger = Nothing
		Helper.ShowExclaimation(String.Format(App.SCul, App.L("MainForm.Alert.AlertReached"), Date.Now, Frame.Primary.UnitValue, Frame.Primary.Unit))
	End Sub


	Private Sub ConnectDevice(ByVal ConnectionString As String)
		Try
			' An empty string means no port or address: USB if the device supports it, otherwise
			' the simulator. A string starting with "UDP" selects the UDP connection, and anything
			' else a serial port.
			If String.IsNullOrEmpty(ConnectionString) Then
				If (App.Device.Connection And ConnectionType.UsbHid) <> 0 Then
					App.Connection = New Connection.UsbHid(Me)
				Else
					App.Connection = New Connection.Simulator(Me)
				End If
			Else
				If ConnectionString.StartsWith("UDP") Then
					App.Connection = New Connection.UdpNet(Me)
				Else
					App.Connection = New Connection.Serial(Me)
				End If
			End If
			App.Connection.Connect(ConnectionString)
			' The device fills the remote control menu, which is shown only if it has items.
			App.Device.CreateRemoteControlMenu(MenuRemoteControl)
			MenuRemoteControl.Visible = (MenuRemoteControl.MenuItems.Count > 0)
			ApplyStandbySetting()
			' These handlers are the ones that DisconnectDevice removes again.
			AddHandler App.Connection.Connected, AddressOf Connection_Connected
			AddHandler App.Connection.DataRecieved, AddressOf Connection_DataRecieved
			AddHandler App.Connection.Disconnected, AddressOf Connection_Disconnected
			AddHandler App.Connection.NoDataReceived, AddressOf Connection_NoDataReceived
			AddHandler App.Connection.PacketLost, AddressOf Connection_PacketLost
			AddHandler App.Connection.StoreRecieved, AddressOf Connection_StoreRecieved
		Catch ex1 As DeviceNotFoundException
			If ex1.FoundAny Then
				MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), App.Device.Model), MsgBoxStyle.Critical)
			Else : MsgBox(App.L("MainForm.Error.NoUsbDevice"), MsgBoxStyle.Critical)
			End If
			DisconnectDevice()
		Catch ex2 As USB.HidException
			MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), App.Device.Model), MsgBoxStyle.Critical)
			DisconnectDevice()
		Catch ex3 As UnauthorizedAccessException
			MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), ConnectionString), MsgBoxStyle.Critical)
			DisconnectDevice()
		Catch ex4 As Net.Sockets.SocketException
			MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), ConnectionString), MsgBoxStyle.Critical)
			DisconnectDevice()

		Catch ex As IO.IOException
			MsgBox(ex.Message, MsgBoxStyle.Critical) : DisconnectDevice()
		Catch ex1 As InvalidDeviceException
			MsgBox(App.L("InvalidDevice"), MsgBoxStyle.Critical) : DisconnectDevice()
		Catch ex As TimeoutException
			MsgBox(App.L("InvalidDevice"), MsgBoxStyle.Critical) : DisconnectDevice()
		Catch ex As Exception
			' Unexpected errors still clean up before being rethrown.
			DisconnectDevice() : Throw
		End Try

		' The title and warning panel show whether the attempt left a connection in place.
		If App.Connection IsNot Nothing Then
			Me.Text = "TelviZa ENV Tool - " & App.L("MainForm.ConnectedWith") & App.Device.Model
			UpdateWarnRegion(WarnState.NoWarn, 0)
		Else
			Me.Text = "TelviZa ENV Tool - " & App.L("MainForm.NotConnected")
			UpdateWarnRegion(WarnState.NotConnected, 0)
		End If
	End Sub

	Private Sub ConnectNetwork(ByVal ConnectionString As String)
		Try
			' A network client connection also reports progress while it receives data, so it has
			' one extra handler.
			App.Connection = New Connection.Network(Me)
			App.Connection.Connect(ConnectionString)
			AddHandler App.Connection.Connected, AddressOf Connection_Connected
			AddHandler App.Connection.DataRecieved, AddressOf Connection_DataRecieved
			AddHandler App.Connection.Disconnected, AddressOf Connection_Disconnected
			AddHandler App.Connection.NoDataReceived, AddressOf Connection_NoDataReceived
			AddHandler App.Connection.PacketLost, AddressOf Connection_PacketLost
			AddHandler App.Connection.StoreRecieved, AddressOf Connection_StoreRecieved
			AddHandler App.Connection.ProgressChanged, AddressOf Connection_ProgressChanged
			ApplyStandbySetting()
		Catch ex1 As DeviceNotFoundException
			MsgBox(App.L("MainForm.Error.ConnectionFailed"), MsgBoxStyle.Critical)
			' App.Connection is already set here, so the disconnect handler tears the failed
			' connection down.
			MenuConnectionDisConnect_Click(Me, EventArgs.Empty)
		Catch ex As Net.Sockets.SocketException
			MsgBox(App.L("MainForm.Error.ConnectionFailed") & Environment.NewLine & ex.Message, MsgBoxStyle.Critical)
			MenuConnectionDisConnect_Click(Me, EventArgs.Empty)
		Catch
			MenuConnectionDisConnect_Click(Me, EventArgs.Empty) : Throw
		End Try
		If App.Connection IsNot Nothing Then
			Me.Text = "TelviZa ENV Tool - " & App.L("MainForm.ConnectedWith") & ConnectionString
			' The panel shows the connecting state until Connection_Connected sets NoWarn.
			UpdateWarnRegion(WarnState.Connecting, 0)
		Else : Me.Text = "TelviZa ENV Tool - " & App.L("MainForm.NotConnected")
		End If
	End Sub

	''' <summary>
	''' Closes the server first, then the connection, then resets the UI. It can be called when
	''' nothing is connected.
	''' </summary>
	Private Sub DisconnectDevice()
		If App.Server IsNot Nothing Then
			Try
				App.Server.Dispose() : App.Server = Nothing
			Catch : End Try
		End If
		If App.Connection IsNot Nothing Then
			' Handlers are removed before Dispose, so the form gets no events from a connection
			' being torn down. Removing ProgressChanged, which ConnectDevice never attaches, does
			' nothing in that case.
			RemoveHandler App.Connection.Connected, AddressOf Connection_Connected
			RemoveHandler App.Connection.DataRecieved, AddressOf Connection_DataRecieved
			RemoveHandler App.Connection.Disconnected, AddressOf Connection_Disconnected
			RemoveHandler App.Connection.NoDataReceived, AddressOf Connection_NoDataReceived
			RemoveHandler App.Connection.PacketLost, AddressOf Connection_PacketLost
			RemoveHandler App.Connection.StoreRecieved, AddressOf Connection_StoreRecieved
			RemoveHandler App.Connection.ProgressChanged, AddressOf Connection_ProgressChanged
			App.Connection.Dispose() : App.Connection = Nothing
			' Called after App.Connection is cleared, so only the display reset in
			' Connection_Disconnected runs.
			Connection_Disconnected(Nothing, EventArgs.Empty)
		End If
		Me.Text = "TelviZa ENV Tool - " & App.L("MainForm.NotConnected")
		MenuRemoteControl.MenuItems.Clear()
		MenuRemoteControl.Visible = False
		' With no connection left, the standby block is lifted.
		ApplyStandbySetting()
	End Sub


	''' <summary>
	''' The LCD type is found by swapping the namespace, "NS.Devices.X" to "NS.UI.LCD.X". Without a
	''' match the TelviZa_4960 LCD is used. The control is replaced only when the type differs, and
	''' the new one needs its location set again.
	''' </summary>
	Private Sub CheckLCD(ByVal FrameType As String)
		Dim FallbackLCD As String = App.NS & ".UI.LCD.TelviZa_4960"
		Dim ReqLCD As String = FrameType.Replace(App.NS & ".Devices.", App.NS & ".UI.LCD.")
		' A quick exit when the current control already has the requested type name.
		If ReqLCD.Equals(Lcd.GetType.FullName) Then Return
		Dim T As Type = Assembly.GetExecutingAssembly.GetType(ReqLCD)
		If T Is Nothing Then T = Assembly.GetExecutingAssembly.GetType(FallbackLCD)
		' A second check after the fallback keeps the fallback control when it is already shown.
		If T.Equals(Lcd.GetType) Then Return
		Controls.Remove(Lcd) : Lcd.Dispose()
		' LCD types must derive from LCD.LcdBase and have a constructor without parameters.
		Lcd = DirectCast(Activator.CreateInstance(T), LCD.LcdBase)
		Lcd.Location = New Point(Helper.OPadX, Helper.OPadY)
		Controls.Add(Lcd)
	End Sub

	Private Function CheckFrameUnit(ByVal Unit As String) As Boolean
		' A frame in a different unit starts a new log. If App.LastUnit is Nothing, Equals returns
		' False, so such a frame resets the store too.
		If Not Unit.Equals(App.LastUnit) Then
			' The old log is saved and a new auto-save file is started, as when starting a new
			' log.
			If MenuFileAutoSave.Checked Then
				MenuFileAutoSave_Click(Me, EventArgs.Empty)
				MenuFileAutoSave_Click(Me, EventArgs.Empty)
			End If

			App.Data = New DataStore
			lvLog.Items.Clear()

			' Returning False drops the frame that revealed the change; from the next frame in the
			' new unit, frames are recorded again.
			App.LastUnit = Unit : Return False
		Else : Return True
		End If
	End Function

	Private Sub UpdateLabels(ByVal Frame As TelviZa.Devices.Device)
		' An infinite reading is shown as "OL".
		If Double.IsInfinity(Frame.Primary.Value) Then
			lblActual.Text = "OL"
		Else : lblActual.Text = Core.DataStore.ValueToString(Frame.Primary.Value, Frame.Primary.Range, Frame.Primary.Unit)
		End If

		lblMin.Text = Core.DataStore.UnitValueToString(App.Data.Min, Frame.Primary.Unit, -3)
		' If the maximum is not a number, it is shown as "∞ + " followed by the largest finite
		' value.
		If App.IsNumeric(App.Data.Max) Then
			lblMax.Text = Core.DataStore.UnitValueToString(App.Data.Max, Frame.Primary.Unit, -3)
		Else : lblMax.Text = "∞ + " & Core.DataStore.UnitValueToString(App.Data.MaxNotInf, Frame.Primary.Unit, -3)
		End If
		lblAvg.Text = Core.DataStore.UnitValueToString(App.Data.Average, Frame.Primary.Unit, -3)
		lblAvg1min.Text = Core.DataStore.UnitValueToString(App.Data.Average1Min, Frame.Primary.Unit, -3)

		' Static values that persist between calls. The tooltips are set again only when the time
		' of the minimum or maximum changes, not for every frame.
		Static LastMaxOc, LastMinOc As Date

		If App.Data.MinOccoured <> LastMinOc Then
			ToolTip.SetToolTip(lblMin, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MinOccoured))
			LastMinOc = App.Data.MinOccoured
		End If
		If App.Data.MaxOccoured <> LastMaxOc Then
			ToolTip.SetToolTip(lblMax, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MaxOccoured))
			LastMaxOc = App.Data.MaxOccoured
		End If
	End Sub

	''' <summary>
	''' Fills the labels for stored data with no live frame, such as a loaded file. The unit comes
	''' from the last entry, so the store must not be empty.
	''' </summary>
	Private Sub UpdateLabels()
		lblActual.Text = "-.---"
		lblMin.Text = Core.DataStore.UnitValueToString(App.Data.Min, (App.Data(App.Data.Count - 1).Unit), -3)
		If App.IsNumeric(App.Data.Max) Then
			lblMax.Text = Core.DataStore.UnitValueToString(App.Data.Max, (App.Data(App.Data.Count - 1).Unit), -3)
		Else : lblMax.Text = "∞ + " & Core.DataStore.UnitValueToString(App.Data.MaxNotInf, (App.Data(App.Data.Count - 1).Unit), -3)
		End If
		lblAvg.Text = Core.DataStore.UnitValueToString(App.Data.Average, (App.Data(App.Data.Count - 1).Unit), -3)
		lblAvg1min.Text = Core.DataStore.UnitValueToString(App.Data.Average1Min, (App.Data(App.Data.Count - 1).Unit), -3)

		ToolTip.SetToolTip(lblMin, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MinOccoured))
		ToolTip.SetToolTip(lblMax, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MaxOccoured))
	End Sub

	Private Sub UpdateListview(ByVal Frame As TelviZa.Devices.Device)
		lvLog.BeginUpdate()
		' Sampled before adding the row, so the list follows new rows only if the user was already
		' at the bottom.
		Dim scrl As Boolean = AutoScrollEnabled()
		' Cells are the empty dummy cell, the row index (the count before adding, starting at 0),
		' the current time, value and range with unit for primary and secondary, with infinity
		' shown as "∞".
		lvLog.Items.Add(New ListViewItem(New String() {"", lvLog.Items.Count.ToString(App.SCul), Date.Now.ToString(App.SCul), If(Double.IsInfinity(Frame.Primary.Value), "∞", Frame.Primary.Value.ToString(App.SCul)), Frame.Primary.Range & Frame.Primary.Unit, If(Double.IsInfinity(Frame.Secondary.Value), "∞", Frame.Secondary.Value.ToString(App.SCul)), Frame.Secondary.Range & Frame.Secondary.Unit}))
		lvLog.EndUpdate()
		' Mono's ListView scrolls only outside BeginUpdate, so this and the detail view's scrolling
		' follow EndUpdate.
		If scrl Then lvLog.EnsureVisible(lvLog.Items.Count - 1)
		' When secondary values first appear, the columns are recomputed once so the secondary
		' columns become visible.
		If Not HadSecondary AndAlso App.Data.ContainsSecondary Then lvLog_Resize(Me, EventArgs.Empty) : HadSecondary = True
	End Sub


	''' <summary>
	''' Sets the two warning lines for the given state and decides whether they or the manual
	''' trigger button are visible. Progress is a percentage, used only by the connecting and
	''' processing messages.
	''' </summary>
	Private Sub UpdateWarnRegion(ByVal State As WarnState, ByVal Progress As Integer)
		Dim ShowWarn As Boolean = True
		Dim ShowTrigger As Boolean = False

		Select Case State
			' NoWarn hides the warning lines and shows the trigger button only in manual mode.
			Case WarnState.NoWarn : ShowTrigger = ManualTrigger : ShowWarn = False
			Case WarnState.NotConnected : lblWarning1.Text = App.L("MainForm.Warning.NotConnected.Header") : lblWarning2.Text = App.L("MainForm.Warning.NotConnected.Message")
			Case WarnState.NoData : lblWarning1.Text = App.L("MainForm.Warning.NoData.Header") : lblWarning2.Text = App.L("MainForm.Warning.NoData.Message")
			Case WarnState.NoDataNetwork : lblWarning1.Text = App.L("MainForm.Warning.NoDataNetwork.Header") : lblWarning2.Text = App.L("MainForm.Warning.NoDataNetwork.Message")
			Case WarnState.Loading : lblWarning1.Text = App.L("MainForm.Warning.OpenFile.Header") : lblWarning2.Text = App.L("MainForm.Warning.OpenFile.Message")
			Case WarnState.BeginConnect : lblWarning1.Text = App.L("MainForm.Warning.NetConnect.Header") : lblWarning2.Text = ""
			Case WarnState.Connecting : lblWarning1.Text = App.L("MainForm.Warning.NetConnect.Header") : lblWarning2.Text = String.Format(App.ICul, App.L("MainForm.Warning.NetConnect.ReceivingData"), Progress)
			Case WarnState.Processing : lblWarning1.Text = App.L("MainForm.Warning.NetConnect.ProcessingData.Header") : lblWarning2.Text = String.Format(App.ICul, App.L("MainForm.Warning.NetConnect.ProcessingData.Message"), Progress)
			' Shows when the next frame will be recorded: the last entry's time plus the interval.
			' This needs a non-empty store, which the caller checks.
			Case WarnState.TriggerIntervall : lblWarning1.Text = App.L("MainForm.Warning.IntervallTrigger.Header") : lblWarning2.Text = String.Format(App.SCul, App.L("MainForm.Warning.IntervallTrigger.Message"), (App.Data(App.Data.Count - 1).DateTime + IntervalTrigger).ToLongTimeString)
			Case WarnState.TriggerAuto : lblWarning1.Text = App.L("MainForm.Warning.TriggerWaiting.Header") : lblWarning2.Text = App.L("MainForm.Warning.TriggerWaiting.Message")
			Case WarnState.TriggerRange : lblWarning1.Text = App.L("MainForm.Warning.RangeWaiting.Header") : lblWarning2.Text = App.L("MainForm.Warning.RangeWaiting.Message")
			Case WarnState.TriggerTimeRange : lblWarning1.Text = App.L("MainForm.Warning.RegionWaiting.Header") : lblWarning2.Text = String.Format(App.SCul, App.L("MainForm.Warning.RegionWaiting.Message"), StartTime, EndTime)
			Case WarnState.Paused : lblWarning1.Text = App.L("MainForm.Warning.Paused.Header") : lblWarning2.Text = App.L("MainForm.Warning.Paused.Message")
			Case Else : Throw New Exception("Unknown warning state!")
		End Select

		' While an active range excludes the last frame, the warning lines stay visible even for
		' NoWarn, with the text they last had.
		If MinValue <> MaxValue AndAlso App.LastFrame IsNot Nothing AndAlso (App.LastFrame.Primary.UnitValue > MaxValue OrElse App.LastFrame.Primary.UnitValue < MinValue) Then
			ShowWarn = True
		End If

		btnTrigger.Visible = ShowTrigger
		lblWarning1.Visible = ShowWarn : lblWarning2.Visible = ShowWarn
		' DoEvents repaints at once during long work such as ResetListview, but it can also
		' dispatch other queued events before this returns.
		Application.DoEvents()
	End Sub

	''' <summary>
	''' Rebuilds the whole log list from App.Data and shows progress in the warning panel.
	''' </summary>
	Private Sub ResetListview()
		UpdateWarnRegion(WarnState.Processing, 0)
		' HideNoData stops no-data warnings from replacing the progress text while the list is
		' rebuilt.
		HideNoData = True : lvLog.BeginUpdate() : lvLog.Items.Clear()
		Dim LastPercent As Integer = -1
		' Mono's ListView paints during DoEvents even inside BeginUpdate, with item positions not yet laid
		' out for added rows, so the rows are added in one go after the loop.
		Dim Rows As New List(Of ListViewItem)
		For i As Integer = 0 To App.Data.Count - 1
			' The rows hold only the primary value; the index is Rows.Count, which equals i.
			Rows.Add(New ListViewItem(New String() {"", Rows.Count.ToString(App.SCul), App.Data(i).DateTime.ToString(App.SCul), If(Not Double.IsInfinity(App.Data(i).Value), App.Data(i).Value.ToString(App.SCul), "∞"), App.Data(i).Range & App.Data(i).Unit}))
			' Progress is the share of entries done; with 200 entries, i = 50 gives 25. The panel
			' is updated only when the whole number changes.
			Dim Percent As Integer = CInt((i / App.Data.Count) * 100.0R)
			If Percent <> LastPercent Then UpdateWarnRegion(WarnState.Processing, Percent) : LastPercent = Percent
		Next
		lvLog.Items.AddRange(Rows.ToArray())
		lvLog.EndUpdate()
		lvLog.EnsureVisible(lvLog.Items.Count - 1) : HideNoData = False
		' When done, the panel shows the real connection state.
		If App.Connection Is Nothing Then
			UpdateWarnRegion(WarnState.NotConnected, 0)
		Else : UpdateWarnRegion(WarnState.NoWarn, 0)
		End If
		lvLog_Resize(Me, EventArgs.Empty)
	End Sub

	''' <summary>
	''' Finds whether the list is scrolled to its end. The scroll range and position come from the
	''' native vertical scroll bar, and the number of visible rows from the client height divided by
	''' the first row's height.
	''' </summary>
	Private Function AutoScrollEnabled() As Boolean
		If lvLog.Items.Count > 0 Then
			Dim MinScroll, MaxScroll As Integer
			NativeMethods.GetScrollRange(lvLog.Handle, NativeTypes.ScrollBar.Vertikal, MinScroll, MaxScroll)
			Dim CurrentPos As Integer = NativeMethods.GetScrollPos(lvLog.Handle, NativeTypes.ScrollBar.Vertikal)
			Dim ViewedItems As Integer = lvLog.ClientSize.Height \ lvLog.GetItemRect(0).Height
			' At the end when position plus visible rows reaches the maximum: with a maximum of
			' 100 and 20 visible rows, position 80 counts as the end.
			LogAutoScroll = CurrentPos + ViewedItems >= MaxScroll
		End If
		Return LogAutoScroll
	End Function

	Private Shared Function OpenFilter() As String
		Dim FilterList As List(Of String) = SplitFilter(App.L("MainForm.File.OpenFilter"))
		' After the first RemoveAt(2), the fourth pair moves into place 2, so the third and fourth
		' pairs are both removed from the open filter list.
		FilterList.RemoveAt(2) : FilterList.RemoveAt(2) : Return String.Join("|", FilterList.ToArray)
	End Function
	Private Shared Function SaveFilter() As String
		Dim FilterList As List(Of String) = SplitFilter(App.L("MainForm.File.SaveFilter"))
		' The save filter drops its second pair; the remaining order is the one the save handlers
		' map to 1 XML, 2 CSV and 3 text.
		FilterList.RemoveAt(1) : Return String.Join("|", FilterList.ToArray)
	End Function
	''' <summary>
	''' Groups a "|"-separated filter string into description|pattern pairs, so "A|*.a|B|*.b"
	''' becomes "A|*.a" and "B|*.b". Empty parts are dropped, and the parts must come in an even
	''' number for tmp(i + 1) to exist.
	''' </summary>
	Private Shared Function SplitFilter(ByVal Data As String) As List(Of String)

		Dim tmp As New List(Of String), out As New List(Of String)
		tmp.AddRange(Data.Split(New [Char]() {"|"c}, StringSplitOptions.RemoveEmptyEntries))
		For i As Integer = 0 To tmp.Count - 1 Step 2
			out.Add(tmp(i) & "|" & tmp(i + 1))
		Next
		Return out

	End Function

	''' <summary>
	''' Blocks system standby only while the menu option is checked and a connection is up; it runs
	''' after each connect, disconnect and change of the option.
	''' </summary>
	Private Sub ApplyStandbySetting()
		Dim PreventStandby As Boolean

		If MenuFileDisableStandby.Checked Then
			If App.Connection IsNot Nothing AndAlso App.Connection.IsConnected Then
				PreventStandby = True
			Else
				PreventStandby = False
			End If
		Else : PreventStandby = False
		End If

		If PreventStandby Then
			' SetThreadExecutionState is the Win32 call that tells the system this thread needs it
			' running; None is passed otherwise.
			NativeMethods.SetThreadExecutionState(NativeTypes.Execution_State.System_Required)
		Else : NativeMethods.SetThreadExecutionState(NativeTypes.Execution_State.None)
		End If
	End Sub

End Class
End Namespace
