' Builds the settings window's symbol browser and frame picker from a system folder on disk.
' funSGSystemLoad turns each subfolder not starting with an underscore into an Expander whose
' WrapPanel holds one button per .prb file, after renaming any .rfa files there to .prb. Tooltips
' come from a same-named .xml file, and images come from a same-named .png or from the file's
' embedded preview. It then makes sure the _Config, _Frame and _JunctionBox subfolders exist,
' fills cboSystemSearch, and calls subSystemFrameLoad, which needs dirSGSystemFrame set first and
' leaves strSystemFrame set for the label choice that follows. subSystemFrameLoad shows one toggle
' button per .prb in _Frame and keeps the chosen frame in System.xml under strSGSystemAktuellPath,
' while subExpanderClose_Click collapses all groups.
Imports System.IO
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class SystemSettingsWindow
    Inherits Window

    ''' <summary>
    ''' Returns False only when the folder does not exist, leaving the window untouched; in every
    ''' other case it rebuilds the lists and returns True, since failures inside are caught or shown
    ''' in a message box.
    ''' </summary>
    Public Function funSGSystemLoad(dirSGSystem As DirectoryInfo) As Boolean

        Dim clsini As New TinINI.clsINI
        If dirSGSystem.Exists = False Then
            Return False
        End If

        Try
            ' Clearing first means a repeated load replaces the groups instead of appending a
            ' second copy of them.
            stkSystemSymbole.Children.Clear()
        Catch ex As Exception

        End Try

        ' Each offset combo is moved to index 1 and then back to 0, so a selection change to 0
        ' happens even when 0 was already selected; setting the same index twice in a row would
        ' not change the selection.
        cboSystemOffset01H.SelectedIndex = 1
        cboSystemOffset01B.SelectedIndex = 1
        cboSystemOffset02H.SelectedIndex = 1
        cboSystemOffset02B.SelectedIndex = 1
        cboSystemOffset03H.SelectedIndex = 1
        cboSystemOffset03B.SelectedIndex = 1
        cboSystemOffset04H.SelectedIndex = 1
        cboSystemOffset04B.SelectedIndex = 1
        cboSystemOffset01H.SelectedIndex = 0
        cboSystemOffset01B.SelectedIndex = 0
        cboSystemOffset02H.SelectedIndex = 0
        cboSystemOffset02B.SelectedIndex = 0
        cboSystemOffset03H.SelectedIndex = 0
        cboSystemOffset03B.SelectedIndex = 0
        cboSystemOffset04H.SelectedIndex = 0
        cboSystemOffset04B.SelectedIndex = 0

        Dim XMLClass As New TinINI.clsXML
        ' The subfolders are put in the order defined by myDirComparer before any Expanders are
        ' created, so the panel shows the groups in that order.
        Dim dirSymbolList As DirectoryInfo() = dirSGSystem.GetDirectories
        Array.Sort(dirSymbolList, New myDirComparer())
        For Each DirSymbole As DirectoryInfo In dirSymbolList
            ' Folders whose names start with an underscore hold settings rather than symbols; this
            ' also skips the _Config, _Frame and _JunctionBox folders created below.
            If DirSymbole.Name.Substring(0, 1) = "_" Then
                Continue For
            End If

            Dim expander = New System.Windows.Controls.Expander()

            Dim wbExpander As New System.Windows.Controls.WrapPanel
            Dim cmExpander = New ContextMenu
            Dim miExpanderOpen = New MenuItem
            Dim miIconOpen = New System.Windows.Controls.Image
            miExpanderOpen.Header = strToolTip2
            ' Both menu items get handlers that act on every group at once, not only on the
            ' Expander that owns the menu.
            AddHandler miExpanderOpen.Click, AddressOf subExpanderOpen_Click
            cmExpander.Items.Add(miExpanderOpen)
            Dim imgsrcOpen = New BitmapImage(New Uri("/jalvoLor;component/Images/ExpandOpen.png", UriKind.RelativeOrAbsolute))
            miIconOpen.Stretch = Stretch.Uniform
            miIconOpen.Source = imgsrcOpen
            miIconOpen.Width = 16
            miIconOpen.Height = 16
            miExpanderOpen.Tag = "ExpandOpen"
            miExpanderOpen.Icon = miIconOpen

            Dim miExpanderClose = New MenuItem
            Dim miIconClose = New System.Windows.Controls.Image
            miExpanderClose.Header = strToolTip1
            AddHandler miExpanderClose.Click, AddressOf subExpanderClose_Click
            cmExpander.Items.Add(miExpanderClose)
            Dim imgsrcClose = New BitmapImage(New Uri("/jalvoLor;component/Images/ExpandClose.png", UriKind.RelativeOrAbsolute))
            miIconClose.Stretch = Stretch.Uniform
            miIconClose.Source = imgsrcClose
            miIconClose.Width = 16
            miIconClose.Height = 16
            miExpanderClose.Tag = "ExpandClose"
            miExpanderClose.Icon = miIconClose

            ' This targets the window itself rather than this expander, so the same setting is
            ' applied again on each pass of the loop.
            ContextMenuService.SetShowOnDisabled(Me, True)

            Dim brushBackground As New Media.LinearGradientBrush
            ' The selector is fixed at "7", so the menu always gets the colour 199, 112, 112;
            ' these values go into the shared strColor_ fields before being read back for the
            ' gradient.
            Dim strIconUnterscheidung As String = "7"
            Select Case strIconUnterscheidung
                Case "7"
                    strColor_R = 199
                    strColor_G = 112
                    strColor_B = 112
                Case Else
            End Select
            brushBackground.GradientStops.Add(New System.Windows.Media.GradientStop(Color.FromRgb(strColor_R, strColor_G, strColor_B), 0.0))
            brushBackground.GradientStops.Add(New System.Windows.Media.GradientStop(Colors.White, 1.0))
            ' Start and end points at x 0.5 make a vertical gradient, with the red tone at the top
            ' of the menu fading to white at the bottom.
            brushBackground.StartPoint = New Windows.Point(0.5, 0)
            brushBackground.EndPoint = New Windows.Point(0.5, 1)
            cmExpander.Background = brushBackground

            expander.ContextMenu = cmExpander

            Dim bExpanderHeader As Boolean = False
            Dim WPFbullet = New Primitives.BulletDecorator
            Try 'Eintragung eines Icons aus Dateien
                For Each DateiDirSymbole As FileInfo In DirSymbole.GetFiles("*.png")
                    ' Only the names Gruppe.png and gruppe.png are accepted; any other PNG in the
                    ' group folder is ignored for the header.
                    If DateiDirSymbole.Name = "Gruppe.png" Or DateiDirSymbole.Name = "gruppe.png" Then
                        Dim WPFIcon = New System.Windows.Controls.Image
                        WPFIcon.Width = 24
                        WPFIcon.Height = 24
                        Dim bitmap = New System.Windows.Media.Imaging.BitmapImage
                        bitmap.BeginInit()
                        bitmap.UriSource = New Uri(DateiDirSymbole.FullName)
                        bitmap.EndInit()
                        WPFIcon.Source = bitmap
                        WPFbullet.Bullet = WPFIcon
                        Dim btname As New TextBlock
                        myclsTinCommands = New clsTinCommands
                        ' The header text is the group name produced by funGruppenNameTranslate
                        ' from the folder path, not the raw folder name.
                        btname.Text = myclsTinCommands.funGruppenNameTranslate(DirSymbole.FullName)
                        btname.Margin = New Thickness(10, 0, 0, 0)
                        btname.VerticalAlignment = Windows.VerticalAlignment.Center
                        WPFbullet.Child = btname
                        WPFbullet.FlowDirection = Windows.FlowDirection.LeftToRight
                        bExpanderHeader = True
                    End If
                Next
            Catch ex As Exception
                ' Any failure while reading the icon or the name drops the flag, so the header
                ' falls back to the plain folder name even if the bullet was partly built.
                bExpanderHeader = False
            End Try
            If bExpanderHeader = True Then expander.Header = WPFbullet Else expander.Header = DirSymbole.Name.Trim

            ' The trimmed full path is kept on the Expander so that code handling it later can
            ' locate the folder on disk.
            expander.Tag = DirSymbole.FullName.Trim
            expander.HorizontalAlignment = HorizontalAlignment.Left
            expander.IsExpanded = False

            stkSystemSymbole.Children.Add(expander)

            wbExpander.VerticalAlignment = VerticalAlignment.Stretch
            wbExpander.HorizontalAlignment = HorizontalAlignment.Stretch

            expander.Content = wbExpander

            AddHandler expander.Expanded, AddressOf subdynamicExpander_Expanded

            Dim strExtension As String = ".prb"

            ' Each .rfa file is converted to .prb in place before the button loop reads the
            ' folder; for example, Door.rfa becomes Door.prb. If Door.prb already exists, it is
            ' overwritten by a copy, and the .rfa is then deleted.
            For Each symbolFile As FileInfo In DirSymbole.GetFiles("*.rfa")
                Dim strFileName = Path.GetDirectoryName(symbolFile.FullName) & strTrennzeichen & Path.GetFileNameWithoutExtension(symbolFile.Name) & ".prb"
                If File.Exists(strFileName) Then
                    Try
                        ' When the copy or delete fails, the error is swallowed and the .rfa
                        ' stays. It gets no button because the next loop only lists .prb files.
                        File.Copy(symbolFile.FullName, strFileName, True)
                        File.Delete(symbolFile.FullName)
                    Catch ex As Exception
                    End Try
                Else
                    Try
                        File.Move(symbolFile.FullName, strFileName)
                    Catch ex As Exception
                    End Try

                End If
            Next

            ' Each .prb file becomes one button whose Tag holds its full path, and the sidecar
            ' files are found by swapping the extension on the same base name.
            For Each symbolFile As FileInfo In DirSymbole.GetFiles("*" & strExtension)
                Dim button = New System.Windows.Controls.Button
                button.Tag = symbolFile.FullName
                Dim XMLDatei As String
                Try
                    Dim strWertTemp As String
                    XMLDatei = Path.GetDirectoryName(symbolFile.FullName) & strTrennzeichen & Path.GetFileNameWithoutExtension(symbolFile.Name) & ".xml"
                    ' The tooltip starts as the bare file name, and type names from the XML are
                    ' appended below it one per line, for example "Door", then "Type A", then
                    ' "Type B".
                    button.ToolTip = Path.GetFileNameWithoutExtension(symbolFile.Name)
                    If File.Exists(XMLDatei) = True Then
                        Dim xmlCommandDoublette As Boolean = False
                        ' strRFANameTrans is a shared field, so it is reset here to keep a
                        ' previous file's translation from deciding how this file's types are
                        ' listed.
                        strRFANameTrans = ""

                        strWertTemp = XMLClass.funXMLWertLesen(XMLDatei, "Family", "Name").Trim
                        ' A translation is only looked up when the German Family name is
                        ' non-empty. A language other than the four listed leaves strRFANameTrans
                        ' empty, and the untranslated branch is then used.
                        If strWertTemp <> "" Then
                            Select Case strSprache
                                Case "deutsch"
                                    strRFANameTrans = XMLClass.funXMLWertLesen(XMLDatei, "Family", "Name").Trim
                                Case "francaise"
                                    strRFANameTrans = XMLClass.funXMLWertLesen(XMLDatei, "Family", "Name1").Trim
                                Case "italiano"
                                    strRFANameTrans = XMLClass.funXMLWertLesen(XMLDatei, "Family", "Name2").Trim
                                Case "english"
                                    strRFANameTrans = XMLClass.funXMLWertLesen(XMLDatei, "Family", "Name3").Trim
                            End Select
                        End If

                        Dim XmlDox As New XmlDocument()
                        XmlDox.Load(XMLDatei)
                        Dim XmlRoot As XmlNode = XmlDox.DocumentElement
                        ' Only Typ elements directly under the root element are read; a file with
                        ' none leaves the tooltip as just the file name.
                        Dim xnl As XmlNodeList = XmlRoot.SelectNodes("Typ")
                        For i As Integer = 0 To xnl.Count - 1
                            If strRFANameTrans = "" Then
                                ' Without a translated family name, the first child node of each
                                ' Typ supplies the line, whatever that element is called.
                                button.ToolTip = button.ToolTip & vbNewLine & xnl(i).ChildNodes(0).InnerText
                            Else
                                Select Case strSprache
                                    Case "deutsch"
                                        Try
                                            ' A Typ without the language element returns Nothing
                                            ' here; the resulting exception is caught, so only
                                            ' that type is left out of the tooltip.
                                            If xnl(i)("Name").InnerText <> "" Then button.ToolTip = button.ToolTip & vbNewLine & xnl(i)("Name").InnerText
                                        Catch ex As Exception

                                        End Try
                                    Case "francaise"
                                        Try
                                            If xnl(i)("Name1").InnerText <> "" Then button.ToolTip = button.ToolTip & vbNewLine & xnl(i)("Name1").InnerText
                                        Catch ex As Exception

                                        End Try
                                    Case "italiano"
                                        Try
                                            If xnl(i)("Name2").InnerText <> "" Then button.ToolTip = button.ToolTip & vbNewLine & xnl(i)("Name2").InnerText
                                        Catch ex As Exception

                                        End Try
                                    Case "english"
                                        Try
                                            If xnl(i)("Name3").InnerText <> "" Then button.ToolTip = button.ToolTip & vbNewLine & xnl(i)("Name3").InnerText
                                        Catch ex As Exception

                                        End Try
                                End Select
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try
                ' The height is always set from strButtonSize, but the width only when the button
                ' shows an image, so text buttons size themselves to their caption.
                button.Height = strButtonSize
                button.Background = Media.Brushes.Transparent
                button.Margin = New Thickness(2, 2, 2, 2)
                'Add resource
                button.Style = Me.FindResource("BorderlessButton")
                ' With ClickMode.Press, Click is raised on mouse-down rather than on release.
                button.ClickMode = ClickMode.Press
                Dim strRevitFile As String = Path.GetDirectoryName(symbolFile.FullName) & strTrennzeichen & Path.GetFileNameWithoutExtension(symbolFile.Name) & strExtension
                Dim strIcon As String
                strIcon = Path.GetDirectoryName(symbolFile.FullName) & strTrennzeichen & Path.GetFileNameWithoutExtension(symbolFile.Name) & ".png"
                'Icon
                If File.Exists(strIcon) = True Then
                    Dim imageDefault = New System.Windows.Controls.Image
                    button.Width = strButtonSize
                    Dim imgDefault2DIcon = New BitmapImage()
                    imgDefault2DIcon.BeginInit()
                    imgDefault2DIcon.UriSource = New Uri(strIcon)
                    imgDefault2DIcon.EndInit()
                    imageDefault.Source = imgDefault2DIcon
                    button.Content = imageDefault
                Else
                    Dim newStorage = New OpenRevitOleStorage.StructuredStorage.Storage(strRevitFile)
                    ' When the storage cannot be opened, the button falls back to showing the file
                    ' name as text.
                    If newStorage.IsInitialized = False Then
                        button.Height = strButtonSize
                        button.Content = Path.GetFileNameWithoutExtension(symbolFile.Name)
                    Else
                        Try
                            Dim image = New System.Windows.Controls.Image
                            button.Width = strButtonSize
                            Dim BitmapImg As System.Drawing.Bitmap = newStorage.ThumbnailImage.GetPreviewAsImage()
                            ' The preview is copied into a new bitmap and saved as PNG bytes,
                            ' because WPF cannot show a System.Drawing bitmap directly; both
                            ' bitmaps are disposed once the bytes are in the memory stream.
                            Dim b2 As New System.Drawing.Bitmap(BitmapImg)

                            Dim ms As New System.IO.MemoryStream '' Objekt aus der Klasse MemoryStream erzeugen
                            b2.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                            b2.Dispose()
                            BitmapImg.Dispose()
                            Dim imgBMP As New BitmapImage
                            imgBMP.BeginInit()
                            ' The decoder is given a fresh stream built from the PNG bytes, and
                            ' that stream is read from position zero.
                            imgBMP.StreamSource = New System.IO.MemoryStream(ms.ToArray())
                            imgBMP.EndInit()

                            image.Source = imgBMP
                            button.Content = image
                        Catch ex As Exception
                            ' Any failure while extracting or converting the preview leaves a text
                            ' button with the file name instead of an image.
                            button.Height = strButtonSize
                            button.Content = Path.GetFileNameWithoutExtension(symbolFile.Name)
                        End Try
                    End If
                    ' The storage is disposed only if the object implements IDisposable; otherwise
                    ' nothing is released here.
                    Dim newStorageDisposable = TryCast(CObj(newStorage), IDisposable)
                    If newStorageDisposable IsNot Nothing Then newStorageDisposable.Dispose()
                End If
                button.AllowDrop = True
                AddHandler button.Click, AddressOf subSymbol_Click
                wbExpander.Children.Add(button)
            Next
        Next

        Try
            ' The three underscore folders are created if absent, and each failure is shown in a
            ' message box without stopping the load. dirSGSystemFrame must be assigned before
            ' subSystemFrameLoad runs below.
            dirSGSystemConfig = New DirectoryInfo(dirSGSystem.FullName & "\_Config")
            If Not Directory.Exists(dirSGSystemConfig.FullName) Then
                Directory.CreateDirectory(dirSGSystemConfig.FullName)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Try
            dirSGSystemFrame = New DirectoryInfo(dirSGSystem.FullName & "\_Frame")
            If Not Directory.Exists(dirSGSystemFrame.FullName) Then
                Directory.CreateDirectory(dirSGSystemFrame.FullName)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Try
            cboSystemSearch.Items.Clear()
        Catch ex As Exception

        End Try
        Try

            dirSGSystemJunctionBox = New DirectoryInfo(dirSGSystem.FullName & "\_JunctionBox")
            If Not Directory.Exists(dirSGSystemJunctionBox.FullName) Then
                Directory.CreateDirectory(dirSGSystemJunctionBox.FullName)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' GetFileNameWithoutExtension returns the empty string for "", so the first search entry
        ' is blank, followed by the two fixed names and then one entry per XML file in _Config.
        cboSystemSearch.Items.Add(Path.GetFileNameWithoutExtension(""))
        cboSystemSearch.Items.Add(Path.GetFileNameWithoutExtension("_LastConfig"))
        cboSystemSearch.Items.Add(Path.GetFileNameWithoutExtension("_LastChoose"))

        For Each DirDatei As FileInfo In dirSGSystemConfig.GetFiles("*.xml")
            cboSystemSearch.Items.Add(Path.GetFileNameWithoutExtension(DirDatei.Name))
        Next

        ' The frame list must be loaded before the label check, because it sets strSystemFrame to
        ' "X" when _Frame holds no .prb files.
        subSystemFrameLoad()

        If strSystemFrame = "X" Then
            lblSystemRaster01.Text = "2DY Symbol Faktor"
        Else
            ' With a frame present, the label on mywpfTinELSwitchGroup is filled from key "12" of
            ' section MaskewpfTinELSwitchGroup in the file at strCfgPath.
            mywpfTinELSwitchGroup.lblSystemRaster01.Text = clsini.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "12")
        End If

        ' Search and save boxes are emptied so that no earlier configuration name remains when the
        ' panel is shown.
        cboSystemSearch.Text = ""
        txtSystemSave.Text = ""
        stkSystem.Visibility = Visibility.Visible
        Return True


    End Function

    ''' <summary>
    ''' Collapses every group Expander. If stkSystemSymbole is missing or a child cannot be treated
    ''' as an Expander, the method stops quietly, and any groups after that child keep their state.
    ''' </summary>
    Private Sub subExpanderClose_Click(sender As Object, e As RoutedEventArgs)
        Dim expItem As Expander
        Try
            If stkSystemSymbole Is Nothing Then
                Exit Sub
            End If
        Catch ex As Exception
            Exit Sub
        End Try
        Try
            For Each expItem In stkSystemSymbole.Children
                expItem.IsExpanded = False
            Next
        Catch ex As Exception
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds the frame toggle buttons from the .prb files in dirSGSystemFrame and records the
    ''' chosen frame in strSystemFrame and in System.xml; dirSGSystemFrame must already be set.
    ''' </summary>
    Public Sub subSystemFrameLoad()

        Dim XMLClass As New TinINI.clsXML
        Dim strDatei As String()

        Try
            wpSystemFrame.VerticalAlignment = VerticalAlignment.Stretch
            wpSystemFrame.HorizontalAlignment = HorizontalAlignment.Stretch
            ' The panel is cleared before it is added to stkSystemFrame; if the Add throws, the
            ' exception is ignored and the cleared panel is refilled below.
            wpSystemFrame.Children.Clear()
            Me.stkSystemFrame.Children.Add(wpSystemFrame)
        Catch ex As Exception
            Dim Errormessage1 = ex
        End Try

        ' Only .prb files in _Frame count as frames; their matching .png files are used only as
        ' icons.
        strDatei = Directory.GetFiles(dirSGSystemFrame.FullName, "*.prb")
        If strDatei.Length = 0 Then
            ' Without any frame file, the copy and offset buttons are collapsed and take no space,
            ' while the adjustment buttons below are only hidden and keep their layout space.
            cmdSystemCopy.Visibility = Visibility.Collapsed
            cmdSystemOffset1Copy.Visibility = Visibility.Collapsed
            cmdSystemOffset2Copy.Visibility = Visibility.Collapsed
            cmdSystemOffset3Copy.Visibility = Visibility.Collapsed
            cmdSystemOffset4Copy.Visibility = Visibility.Collapsed

            Dim button = New System.Windows.Controls.Primitives.ToggleButton
            ' The single "X" button stands for having no frame and is checked at once, since it is
            ' the only choice.
            button.Tag = "X"
            button.ToolTip = "X"
            button.Height = 36
            button.Background = Media.Brushes.Transparent
            button.Margin = New Thickness(2, 2, 2, 2)
            Dim imageDefault = New System.Windows.Controls.Image
            Dim imgDefault2DIcon = New BitmapImage()
            imgDefault2DIcon.BeginInit()
            imgDefault2DIcon.UriSource = New Uri("/jalvoLor;component/Images/64-X.png", UriKind.RelativeOrAbsolute)
            imgDefault2DIcon.EndInit()
            imageDefault.Source = imgDefault2DIcon

            button.Content = imageDefault
            AddHandler button.Click, AddressOf subcmdSystemFrame_Click
            Me.wpSystemFrame.Children.Add(button)
            strSystemFrame = "X"
            button.IsChecked = True

            cmdSystemAdjustmentCenter.Visibility = Visibility.Hidden
            cmdSystemAdjustmentLeft.Visibility = Visibility.Hidden

        Else
            Try
                cmdSystemCopy.Visibility = Visibility.Visible
                cmdSystemOffset1Copy.Visibility = Visibility.Visible
                cmdSystemOffset2Copy.Visibility = Visibility.Visible
                cmdSystemOffset3Copy.Visibility = Visibility.Visible
                cmdSystemOffset4Copy.Visibility = Visibility.Visible

                cmdSystemAdjustmentCenter.Visibility = Visibility.Visible
                cmdSystemAdjustmentLeft.Visibility = Visibility.Visible

                For i = 0 To strDatei.Length - 1
                    Dim button = New System.Windows.Controls.Primitives.ToggleButton
                    ' Frame buttons carry only the file name in Tag and ToolTip, not the full
                    ' path, and that name is the value compared against the SystemFrame setting.
                    button.Tag = Path.GetFileName(strDatei(i))
                    button.ToolTip = Path.GetFileName(strDatei(i))
                    button.Height = 36
                    button.Background = Media.Brushes.Transparent
                    button.Margin = New Thickness(2, 2, 2, 2)
                    Dim strIcon As String
                    strIcon = Path.GetDirectoryName(strDatei(i)) & strTrennzeichen & Path.GetFileNameWithoutExtension(Path.GetFileName(strDatei(i))) & ".png"

                    Dim FileIcon As New System.IO.FileInfo(strIcon)

                    If FileIcon.Exists = True Then

                        Dim image = New System.Windows.Controls.Image
                        button.Width = 36
                        Dim imgDefault2DIcon = New BitmapImage()
                        imgDefault2DIcon.BeginInit()
                        imgDefault2DIcon.UriSource = New Uri(strIcon)
                        imgDefault2DIcon.EndInit()
                        image.Source = imgDefault2DIcon
                        button.Content = image
                    Else
                        button.Height = 36
                        button.Content = Path.GetFileName(strDatei(i))
                    End If
                    ' A button is checked when its file name equals the saved SystemFrame. If the
                    ' saved name matches no file and is neither empty nor "X", no button is
                    ' checked and strSystemFrame keeps the value it had before this call.
                    If XMLClass.funXMLWertLesen(strSGSystemAktuellPath & strTrennzeichen & "System.xml", "Setting", "SystemFrame").Trim = Path.GetFileName(strDatei(i)) Then
                        strSystemFrame = Path.GetFileName(strDatei(i))
                        button.IsChecked = True
                    End If
                    ' With no saved frame (empty or "X"), the first file is checked and written at once. Later
                    ' reads then return its name, so only one file is picked. For example, with
                    ' A.prb and B.prb and an empty setting, A is checked and saved and B stays
                    ' unchecked.
                    If XMLClass.funXMLWertLesen(strSGSystemAktuellPath & strTrennzeichen & "System.xml", "Setting", "SystemFrame").Trim = "" Or XMLClass.funXMLWertLesen(strSGSystemAktuellPath & strTrennzeichen & "System.xml", "Setting", "SystemFrame").Trim = "X" Then
                        strSystemFrame = Path.GetFileName(strDatei(i))
                        button.IsChecked = True
                        XMLClass.funXMLWertSchreiben(strSGSystemAktuellPath & strTrennzeichen & "System.xml", "Setting", "SystemFrame", strSystemFrame)
                    End If
                    AddHandler button.Click, AddressOf subcmdSystemFrame_Click
                    Me.wpSystemFrame.Children.Add(button)
                Next i
            Catch ex As Exception

            End Try
        End If
        Try
            ' The current choice is written back after either branch. In the no-frame case this
            ' stores "X", so a later load that finds frame files treats the setting as unset and
            ' selects the first file.
            XMLClass.funXMLWertSchreiben(strSGSystemAktuellPath & strTrennzeichen & "System.xml", "Setting", "SystemFrame", strSystemFrame)
        Catch ex As Exception

        End Try
    End Sub


End Class
