' A dialog for choosing a device class, found by reflection as every type in the running assembly
' whose direct base is Devices.Device. Each entry is grouped by its Type and, for known types,
' shows the chipset and connections as a tooltip. An entry's text is its type name with
' underscores shown as spaces. The Device getter, the image resource, the link key and the manual
' file name all convert that text back the other way. Selecting an entry swaps the picture and
' enables the driver and manual buttons only when their files exist under the current directory.
' The Device setter preselects an entry by matching its model against the entry texts.
Imports System
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Forms

Namespace UI
    <System.Runtime.InteropServices.ComVisible(False)> _
    Partial Friend NotInheritable Class DeviceDialog : Inherits DialogBase

        Friend Sub New()

            Image = Helper.GetImage("Select_128.png")
            Text = App.L("DeviceDialog.Title")
            Help = App.L("DeviceDialog.Message")

            'Form-Controls zuweisen
            Controls.AddRange(New Control() { _
                lvSelector, _
                pbImage, _
                btnInstallDriver, _
                btnManual})

            'Form-Controls verteilen
            lvSelector.Bounds = New Rectangle(Helper.OPadX, Helper.OPadY, _
                                            CInt(200 * Helper.MulX), CInt(200 * Helper.MulY))
            ' The only column is "dummy", and its header is hidden below. Its width is the client
            ' width minus 25.
            lvSelector.Columns.Add("dummy", lvSelector.ClientSize.Width - 25)
            ' The group keys must equal DeviceType member names, because entries find their group
            ' through d.Type.ToString.
            lvSelector.Groups.Add("HandDMM", App.L("DeviceDialog.HandDMM"))
            lvSelector.Groups.Add("TableDMM", App.L("DeviceDialog.TableDMM"))
            lvSelector.Groups.Add("Environment", App.L("DeviceDialog.Environment"))
            lvSelector.HeaderStyle = ColumnHeaderStyle.None
            lvSelector.HideSelection = False
            lvSelector.MultiSelect = False
            ' Entries are ordered by text, not by the order reflection returns them, so index 0
            ' below is the alphabetically first entry.
            lvSelector.Sorting = SortOrder.Ascending
            lvSelector.View = View.Details
            lvSelector.ShowItemToolTips = True

            pbImage.BorderStyle = BorderStyle.FixedSingle
            ' The image sits to the right of the list at the same height. Both buttons below span
            ' from the left margin to the image's right edge.
            pbImage.Bounds = New Rectangle(lvSelector.Right + Helper.IPadX, Helper.OPadY, _
                                          CInt(130 * Helper.MulX), lvSelector.Height)
            pbImage.SizeMode = PictureBoxSizeMode.Zoom

            btnInstallDriver.Text = String.Format(App.L("DeviceDialog.InstallDriver"), App.Device.Model)
            btnInstallDriver.Bounds = New Rectangle(Helper.OPadX, pbImage.Bottom + Helper.IPadY, _
                                               pbImage.Right - Helper.OPadX, CInt(21 * Helper.MulY))
            ' The buttons stay disabled until the selection handler finds the files they open.
            btnInstallDriver.Enabled = False
            btnInstallDriver.BackColor = SystemColors.ButtonFace
            btnInstallDriver.UseVisualStyleBackColor = True

            btnManual.Text = String.Format(App.L("DeviceDialog.Manual"), App.Device.Model)
            btnManual.Bounds = New Rectangle(Helper.OPadX, btnInstallDriver.Bottom + Helper.IPadY, _
                                             pbImage.Right - Helper.OPadX, CInt(21 * Helper.MulY))
            btnManual.Enabled = False
            btnManual.BackColor = SystemColors.ButtonFace
            btnManual.UseVisualStyleBackColor = True

            ' Only direct subclasses are listed; deeper descendants are skipped. Each listed type
            ' needs a public instance constructor taking Byte(), because ci is invoked unchecked.
            ' The empty array yields an instance used only to read Type, Chipset and Connection.
            For Each t As Type In Assembly.GetExecutingAssembly.GetTypes
                If t.BaseType Is GetType(Devices.Device) Then

                    Dim ci As ConstructorInfo = t.GetConstructor( _
                        BindingFlags.CreateInstance Or BindingFlags.Public Or BindingFlags.Instance, _
                        Nothing, _
                        CallingConventions.Any, _
                        New Type() {GetType(Byte())}, Nothing)
                    Dim d As Devices.Device = DirectCast(ci.Invoke(New Object() {New Byte() {}}), Devices.Device)

                    Select Case d.Type
                        ' Types reporting Unknown are listed without a group or tooltip.
                        Case Devices.DeviceType.Unknown
                            lvSelector.Items.Add(t.Name.Replace("_"c, " "c))

                        Case Else
                            Dim item As ListViewItem = lvSelector.Items.Add(t.Name.Replace("_"c, " "c))
                            item.Group = lvSelector.Groups(d.Type.ToString)
                            item.ToolTipText = String.Format(App.ICul, App.L("DeviceDialog.DeviceInfo"), _
                                d.Chipset, GetLocalizedConnection(d.Connection))
                    End Select
                End If
            Next
            ' At least one entry must exist. Selecting it raises SelectedIndexChanged, which fills
            ' in the image, the button states and OkEnabled.
            lvSelector.SelectedIndices.Add(0)

            ApplyLayout()

        End Sub

        Private Sub lvSelector_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvSelector.SelectedIndexChanged

            OkEnabled = (lvSelector.SelectedIndices.Count > 0)

            ' The old bitmap is disposed because each selection creates a new one.
            If pbImage.Image IsNot Nothing Then pbImage.Image.Dispose() : pbImage.Image = Nothing

            If lvSelector.SelectedIndices.Count = 1 Then
                Dim name As String = lvSelector.SelectedItems(0).Text
                ' For example, the entry "Foo Bar" looks for the resource App.NS & ".Foo_Bar.jpg".
                Dim resource As String = App.NS & "." & name.Replace(" "c, "_"c)
                Dim img As Drawing.Bitmap = Nothing

                ' A missing or unreadable photo ends up in the Catch with img still Nothing, so
                ' the fallback picture is used instead. A missing fallback is not caught here.
                Try
                    Using s As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(resource & ".jpg")
                        If s Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("Dafuq?! Can't locate my own contents 0.o")
                        ' A copy, as the bitmap would need its stream for as long as it lives.
                        Using tmp As New Drawing.Bitmap(s) : img = New Drawing.Bitmap(tmp) : End Using
                        ' The photo is stretched to the box, while the fallback is shown centred
                        ' at its own size.
                        pbImage.SizeMode = PictureBoxSizeMode.StretchImage
                    End Using
                Catch 'Done below
                End Try
                If img Is Nothing Then
                    Using s As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.NS & ".FallbackImage.png")
                        If s Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("Dafuq?! Can't locate my own contents 0.o")
                        Using tmp As New Drawing.Bitmap(s) : img = New Drawing.Bitmap(tmp) : End Using
                    End Using
                    pbImage.SizeMode = PictureBoxSizeMode.CenterImage
                End If
                pbImage.Image = img

                btnInstallDriver.Enabled = False
                ' Me.Device builds a new instance from the current selection, so dev reflects this
                ' entry.
                Dim dev As Devices.Device = Me.Device
                'Hier noetig, weil Driver vielleicht noch nicht initialisiert...
                dev.ApplyInfo()
                If dev.Driver IsNot Nothing Then
                    ' The button is enabled when Driver names either an existing directory or an
                    ' existing file under the current directory. The click handler starts that
                    ' same path.
                    If IO.Directory.Exists(IO.Path.Combine(Environment.CurrentDirectory, dev.Driver)) Then
                        btnInstallDriver.Enabled = True
                    End If
                    If IO.File.Exists(IO.Path.Combine(Environment.CurrentDirectory, dev.Driver)) Then
                        btnInstallDriver.Enabled = True
                    End If

                    btnInstallDriver.Text = String.Format(App.L("DeviceDialog.InstallDriver"), dev.Model)

                Else
                    btnInstallDriver.Text = String.Format(App.L("DeviceDialog.InstallNoDriver"), dev.Model)
                End If

                ' The manual needs both the Manual folder and a PDF named after the type, with
                ' underscores, not the displayed text.
                btnManual.Enabled = True
                If Not IO.Directory.Exists(IO.Path.Combine(Environment.CurrentDirectory, "Manual")) Then
                    btnManual.Enabled = False
                End If
                If Not IO.File.Exists(IO.Path.Combine(IO.Path.Combine(Environment.CurrentDirectory, "Manual"), Me.Device.GetType.Name & ".pdf")) Then
                    btnManual.Enabled = False
                End If
                If btnManual.Enabled Then
                    btnManual.Text = String.Format(App.L("DeviceDialog.Manual"), dev.Model)
                Else
                    btnManual.Text = String.Format(App.L("DeviceDialog.NoManual"), dev.Model)
                End If

            End If

        End Sub

        Private Sub pbImage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pbImage.Click

            ' The link key is "Links." plus the type name. An empty result means there is no link,
            ' so nothing is opened.
            If lvSelector.SelectedItems.Count = 0 Then Return

            Dim url As String = App.L("Links." & lvSelector.SelectedItems(0).Text.Replace(" "c, "_"c))

            If Not String.IsNullOrEmpty(url) Then
                Diagnostics.Process.Start(url)
            End If

        End Sub

        Private Sub pbImage_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles pbImage.MouseEnter

            ' The cursor and tooltip mirror pbImage_Click. They are recomputed on each enter
            ' because the selection may have changed.
            Dim url As String = String.Empty
            If lvSelector.SelectedItems.Count > 0 Then
                url = App.L("Links." & lvSelector.SelectedItems(0).Text.Replace(" "c, "_"c))
            End If

            If String.IsNullOrEmpty(url) Then
                pbImage.Cursor = Cursors.Default
                ToolTip.SetToolTip(pbImage, String.Empty)

            Else
                pbImage.Cursor = Cursors.Hand
                ToolTip.SetToolTip(pbImage, App.L("DeviceDialog.DetailsLink"))

            End If

        End Sub

        Private Sub btnInstallDriver_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnInstallDriver.Click

            Dim dev As Devices.Device = Me.Device
            dev.ApplyInfo()
            ' The path is rebuilt the same way as in the enablement check. Failures to start it
            ' are ignored.
            Dim fn As String = IO.Path.Combine(Environment.CurrentDirectory, dev.Driver)
            Try
                Diagnostics.Process.Start(fn)
            Catch 'Do nothing 
            End Try

        End Sub

        Private Sub btnManual_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnManual.Click

            Dim fn As String = IO.Path.Combine(IO.Path.Combine(Environment.CurrentDirectory, "Manual"), Device.GetType.Name & ".pdf")
            Try
                Diagnostics.Process.Start(fn)
            Catch 'Do nothing 
            End Try

        End Sub

        ''' <summary>
        ''' Each set flag appends its text plus ", ", and the final two characters are cut off. For
        ''' example, UsbHid with Serial gives "A, B, " and then "A, B". If none of the three flags
        ''' is set, the enum's own text is used, so there are always two characters to cut.
        ''' </summary>
        Private Function GetLocalizedConnection(ByVal Connection As Devices.ConnectionType) As String

            Dim out As String = String.Empty

            If (Connection And Devices.ConnectionType.UsbHid) <> 0 Then _
                out &= App.L("ConnectionType.UsbHid") & ", "
            If (Connection And Devices.ConnectionType.Serial) <> 0 Then _
                out &= App.L("ConnectionType.Serial") & ", "
            If (Connection And Devices.ConnectionType.UdpNetwork) <> 0 Then _
                out &= App.L("ConnectionType.UdpNetwork") & ", "
            If String.IsNullOrEmpty(out) Then out = Connection.ToString & ", "

            Return out.Substring(0, out.Length - 2)

        End Function

        Friend Property Device() As Devices.Device
            Get

                ' This needs a selected entry, otherwise SelectedItems(0) throws. Each call builds
                ' a fresh instance, so changes made to a returned device are not kept.
                Dim ci As ConstructorInfo = Reflection.Assembly.GetExecutingAssembly.GetType(App.NS & ".Devices." & lvSelector.SelectedItems(0).Text.Replace(" "c, "_"c)).GetConstructor( _
                    BindingFlags.CreateInstance Or BindingFlags.Public Or BindingFlags.Instance, _
                    Nothing, _
                    CallingConventions.Any, _
                    New Type() {GetType(Byte())}, Nothing)
                Return DirectCast(ci.Invoke(New Object() {New Byte() {}}), Devices.Device)

            End Get
            Set(ByVal value As Devices.Device)

                ' The selection is cleared first, item by item, as Mono's SelectedIndices.Clear
                ' does nothing before the list is shown. If no item text equals value.Model,
                ' nothing stays selected.
                For Each Item As ListViewItem In lvSelector.Items : Item.Selected = False : Next
                ' The first entry whose text equals the model is selected, which raises
                ' SelectedIndexChanged.
                For i As Integer = 0 To lvSelector.Items.Count - 1
                    If lvSelector.Items(i).Text = value.Model Then
                        lvSelector.SelectedIndices.Add(i)
                        Exit Property
                    End If
                Next

            End Set
        End Property

    End Class
End Namespace
