Namespace UI
    Partial Class DeviceDialog

        ' Layout-Controls
        Private WithEvents lvSelector As New ListView
        Private WithEvents pbImage As New PictureBox
        Private WithEvents btnInstallDriver As New Button
        Private WithEvents btnManual As New Button
        Private ToolTip As New ToolTip

    End Class
End Namespace
