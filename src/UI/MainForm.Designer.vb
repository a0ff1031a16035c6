Namespace UI
Partial Class MainForm
	Inherits Form

	Private MainMenu As New MainMenu
	Private MenuFile As New MenuItem
	Private WithEvents MenuFileNew As New MenuItem
	Private WithEvents MenuFileOpen As New MenuItem
	Private WithEvents MenuFileSave As New MenuItem
	Private WithEvents MenuFileDisableStandby As New MenuItem
	Private WithEvents MenuFileAutoSave As New MenuItem
	Private MenuSeperator1 As New MenuItem
	Private WithEvents MenuFileLanguage As New MenuItem
	Private MenuSeperator2 As New MenuItem
	Private WithEvents MenuFileExit As New MenuItem
	Private WithEvents MenuConnection As New MenuItem
	Private WithEvents MenuConnectionDevice As New MenuItem
	Private WithEvents MenuConnectionDisConnect As New MenuItem
	Private MenuSeperator3 As New MenuItem
	Private WithEvents MenuConnectionConnectServer As New MenuItem
	Private WithEvents MenuConnectionStartStopServer As New MenuItem
	Private WithEvents MenuAdvanced As New MenuItem
	Private WithEvents MenuAdvancedAlert As New MenuItem
	Private WithEvents MenuAdvancedManual As New MenuItem
	Private WithEvents MenuAdvancedTrigger As New MenuItem
	Private WithEvents MenuAdvancedMinMax As New MenuItem
	Private WithEvents MenuAdvancedInterval As New MenuItem
	Private WithEvents MenuAdvancedTimeRegion As New MenuItem
	Private MenuRemoteControl As New MenuItem With {.Visible = False}
	Private WithEvents MenuPause As New MenuItem
	Private MenuHelp As New MenuItem
	Private WithEvents MenuHelpHelp As New MenuItem
	Private WithEvents MenuHelpFeedback As New MenuItem
	Private WithEvents MenuHelpAbout As New MenuItem
	Private WithEvents AutoSaveTimer As Timer

	Private Lcd As LCD.LcdBase = New LCD.Dummy
	Private lblActualText, lblActual, lblMinText, lblMin As New Label
	Private lblMaxText, lblMax As New Label
	Private lblAvgText, lblAvg, lblAvg1minText, lblAvg1min As New Label
	Private Logo As New Logo
	Private WithEvents btnTrigger As New Button
	Private lblWarning1, lblWarning2 As New Label
	Private scLogContainer As New SplitContainer
	Private WithEvents lvLog As New BufferedListView
	Private chDummy, chIndex, chTime, chValue, chUnit, chSecValue, chSecUnit As New ColumnHeader
	Private WithEvents Chart As New ChartControl
	Private ToolTip As New ToolTip

	Private WithEvents LogContext As New ContextMenu
	Private WithEvents LogContextAutoScroll As New MenuItem
	Private WithEvents LogContextClearSelection As New MenuItem
	Private WithEvents LogContextSaveSelection As New MenuItem

End Class
End Namespace
