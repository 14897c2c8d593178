' Builds the group list for one symbol category in the family browser. The category folder is
' resolved first: a "(Firma)_" name is redirected to the company tree, and a missing folder is
' renamed through a translation lookup. The matching StackPanel is then cleared, and each group
' subfolder becomes a collapsed Expander whose WrapPanel holds one Button per family file. Each
' button stores its file path in Tag and takes its picture from a same-named PNG or from the
' preview embedded in the file's structured storage. Its tooltip comes from a same-named XML file
' in the language given by strSprache, and it gets a three-item placement menu. A second pass adds
' groups that exist only in the company folder of the same category, while shared class fields
' such as strButtonSize, strTrennzeichen, strColor_R/G/B and strRFANameTrans are read or
' overwritten along the way.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Imports OpenRevitOleStorage.StructuredStorage

Imports TinINI
Imports System.Xml
Imports System.Windows.Media
Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' Chooses the context-menu gradient colour in the switches below. The values "5" to "9" assign
    ''' fixed RGB components. Any other value leaves strColor_R, strColor_G and strColor_B as they
    ''' already were.
    ''' </summary>
    Private strSkinSystemColor As String = ""

    '----------------------------------------------------------
    '--- Unterprogramme für das dynamische Layout Expander ---
    '----------------------------------------------------------

    Sub subFamilyExpanderLoad(ByVal dir As IO.DirectoryInfo, ByVal strSymArt As String)

        ' dir is the category folder to show, and strSymArt picks the target panel. strSymArt must
        ' be one of Alle, Ar, Heizung, Wasser, Luft, Elektro or Gas; any other value ends the
        ' method right after the folder is resolved, without touching a panel. myclsINI supplies
        ' the company root path through Browser_ProgrammPath_Family_Firma.
        Dim myclsINI As New clsINI
        ' myclsXML reads single values such as Family/Name from the XML file next to each family.
        ' It is shared by all three button-building loops below.
        Dim myclsXML As New clsXML
        '-------------------------------------------------------------------------
        '--- Prüfen ob es sich um einen Firmenordner handelt   --- 02.09.2020  ---
        '-------------------------------------------------------------------------
        Dim blnFirmenverzeichnis As Boolean = False

        ' A folder whose name contains "(Firma)_" is not read where it lies. The marker is removed
        ' and the remaining name is looked up under the company root. For example,
        ' "(Firma)_Heizung" becomes the company root, strTrennzeichen and "Heizung" joined
        ' together.
        If dir.Name.IndexOf("(Firma)_") = -1 Then
        Else
            dir = New IO.DirectoryInfo(myclsINI.Browser_ProgrammPath_Family_Firma(strBrowserGlobalINIPath) & strTrennzeichen & dir.Name.Replace("(Firma)_", ""))
            ' From here on, the flag switches the rest of the method to company rules: files are
            ' listed as .rfa, there is no .prb renaming, and neither merge step runs.
            blnFirmenverzeichnis = True
        End If
        '-------------------------------------------------------------------------
        If dir.Exists = False Then
            '--- Übersetzungstabelle für die Start-Sprache bei Neuaufbau erzeugen ---
            myclsTinCommands = New clsTinCommands
            ' When the folder does not exist, funVerzeichnisNameOriginalTranslate is asked for
            ' another name for it. An empty answer means no match, so the user sees strDialog3 and
            ' no panel is cleared or rebuilt. A non-empty answer replaces only the last path
            ' segment: for a parent P and an answer N, the new folder is P, strTrennzeichen and N.
            strVerzeichnisNameOriginalTrans = myclsTinCommands.funVerzeichnisNameOriginalTranslate(dir.FullName)
            '----------------------------------------------------------------
            '--- Prüfen ob Übersetzung gefunden wird, wenn nein = Abbruch ---
            '----------------------------------------------------------------
            If strVerzeichnisNameOriginalTrans = "" Then
                ' Leaving here keeps whatever the target panel showed before, because clearing
                ' only happens further down.
                MsgBox(strDialog3)
                Exit Sub
            End If
            '----------------------------------------------------------------
            dir = New IO.DirectoryInfo(System.IO.Path.GetDirectoryName(dir.FullName) & strTrennzeichen & strVerzeichnisNameOriginalTrans)
        End If
        ' The check is repeated because the translated folder may not exist either. A missing
        ' company folder also ends here, since it passed through the same translation step.
        If Not dir.Exists Then
            MsgBox(strDialog3)
            Exit Sub
        End If
        '--------------------------------------------------------------------
        '-------- alte Inhalte entfernen, wenn vorhanden --------------------
        Try
            ' The target panel is emptied before rebuilding, so calling this again replaces the
            ' groups instead of adding them twice. An unknown strSymArt exits here, before any
            ' folder is read.
            Select Case strSymArt
                Case "Alle"
                    StackPanelAlle.Children.Clear()
                Case "Ar"
                    StackPanelAr.Children.Clear()
                Case "Heizung"
                    StackPanelHeizung.Children.Clear()
                Case "Wasser"
                    StackPanelWasser.Children.Clear()
                Case "Luft"
                    StackPanelLuft.Children.Clear()
                Case "Elektro"
                    StackPanelElektro.Children.Clear()
                Case "Gas"
                    StackPanelGas.Children.Clear()
                Case Else
                    Exit Sub
            End Select

        Catch ex As Exception
            ' An exception while clearing is only reported. The method then goes on, so new
            ' expanders would be added after any old ones that are still there.
            MsgBox(ex.Message)
        End Try
        '--------------------------------------------------------------------
        Dim subdirs As DirectoryInfo()
        ' subdirs and subdir1 are reused by the company pass further down. They hold regular
        ' groups first and company groups afterwards.
        Dim subdir1 As DirectoryInfo
        '----------------------------------------------------------------------------
        '--- Sortieren der Verzeichnisse nach Namen ---
        '----------------------------------------------------------------------------
        Try
            ' Any failure from here to the end of the first pass, such as an unreadable folder,
            ' jumps to the handler after the loop. Groups already added stay in the panel, and the
            ' company pass still runs.
            subdirs = dir.GetDirectories()

            ' myDirComparer sets the order in which the group expanders are appended to the panel.
            Array.Sort(subdirs, New myDirComparer())
            For Each subdir1 In subdirs
                ' The three reserved folders ZZ00, ZZ01 and ZZ02 never get an expander. Only these
                ' exact names are skipped.
                If subdir1.Name = "ZZ00" Then   ' = Filterverzeichnis 1,2 und 3 
                    Continue For
                End If
                '-----
                If subdir1.Name = "ZZ01" Then    ' = Filterverzeichnis 4,5 
                    Continue For
                End If

                If subdir1.Name = "ZZ02" Then   ' = zur Zeit nicht vergeben 
                    Continue For
                End If
                ' Each group folder gets one expander. Its content is the WrapPanel created next,
                ' which is filled with one button per family file in that folder.
                Dim myExpander As New Expander
                Dim myWrap_Panel As New WrapPanel
                '----------------------------------------------------------
                '---------- Kontextmenue 07.04.2020 -----------------------
                '----------------------------------------------------------
                Dim myctxMenu As New ContextMenu
                '-----------------------------------------------------------
                Dim myMenuItem1 As New MenuItem
                Dim myImageSource1 As ImageSource
                Dim myImage1 As New Image

                ' The group menu has three items: open, close and group settings. Open and close
                ' carry fixed Tag strings. The settings item carries the group folder path
                ' instead, so the three entries differ in their Tag.
                myMenuItem1.Header = strToolTip2
                AddHandler myMenuItem1.Click, AddressOf subExpanderOpen_Click
                myctxMenu.Items.Add(myMenuItem1)

                ' This is a relative pack URI into the jalvoLor assembly, so the PNG must be
                ' compiled into it as a resource. The same applies to every
                ' "/jalvoLor;component" image below.
                myImageSource1 = New BitmapImage(New Uri("/jalvoLor;component/Images/ExpandOpen.png", UriKind.RelativeOrAbsolute))
                ' Menu icons are drawn at 16 by 16 with Uniform stretch, so a non-square PNG keeps
                ' its aspect ratio inside that box.
                myImage1.Stretch = Stretch.Uniform
                myImage1.Source = myImageSource1
                myImage1.Width = 16
                myImage1.Height = 16
                ' The open and close items are told apart by these fixed Tag strings, because both
                ' are built in the same way.
                myMenuItem1.Tag = "ExpandOpen"
                myMenuItem1.Icon = myImage1
                '-----------------------------------------------------------
                Dim myMenuItem2 As New MenuItem
                Dim myImageSource2 As ImageSource
                Dim myImage2 As New Image

                myMenuItem2.Header = strToolTip1
                ' The close item uses subExpanderClose_Click, which is separate from the open
                ' item's handler. Its header is strToolTip1, while the open item uses strToolTip2.
                AddHandler myMenuItem2.Click, AddressOf subExpanderClose_Click
                myctxMenu.Items.Add(myMenuItem2)

                myImageSource2 = New BitmapImage(New Uri("/jalvoLor;component/Images/ExpandClose.png", UriKind.RelativeOrAbsolute))
                myImage2.Stretch = Stretch.Uniform
                myImage2.Source = myImageSource2
                myImage2.Width = 16
                myImage2.Height = 16
                myMenuItem2.Tag = "ExpandClose"
                myMenuItem2.Icon = myImage2
                '-----------------------------------------------------------
                'Einstellungen
                '-----------------------------------------------------------
                Dim myMenuItem4 As New MenuItem
                Dim myImageSource4 As ImageSource
                Dim myImage4 As New Image

                myMenuItem4.Header = strToolTip3
                ' The settings item uses subconGruppeOption_Click, and its header comes from
                ' strToolTip3.
                AddHandler myMenuItem4.Click, AddressOf subconGruppeOption_Click
                myctxMenu.Items.Add(myMenuItem4)

                myImageSource4 = New BitmapImage(New Uri("/jalvoLor;component/Images/64-setting.png", UriKind.RelativeOrAbsolute))
                myImage4.Stretch = Stretch.Uniform
                myImage4.Source = myImageSource4
                myImage4.Width = 16
                myImage4.Height = 16
                ' This Tag is the group folder's full path with surrounding spaces trimmed. It is
                ' the same value that the expander's own Tag receives below.
                myMenuItem4.Tag = subdir1.FullName.Trim
                myMenuItem4.Icon = myImage4
                '-----------------------------------------------------------
                'Einstellungen beenden
                '-----------------------------------------------------------

                ' Kontextmenü OFFEN
                System.Windows.Controls.ContextMenuService.SetShowOnDisabled(Me, True)
                ' The SetShowOnDisabled call just above targets the user control itself, not this
                ' menu. It sets the same value again for every group and every button.
                Dim myColor As New LinearGradientBrush

                ' The colour is recomputed for every group, but it depends only on
                ' strSkinSystemColor. Every group menu, and every button menu built after it,
                ' therefore gets the same start colour.
                Select Case strSkinSystemColor
                    Case "5"
                        strColor_R = 157
                        strColor_G = 177
                        strColor_B = 83
                    Case "6"
                        strColor_R = 14
                        strColor_G = 118
                        strColor_B = 147
                    Case "7"
                        strColor_R = 199
                        strColor_G = 112
                        strColor_B = 112
                    Case "8"
                        strColor_R = 186
                        strColor_G = 124
                        strColor_B = 205
                    Case "9"
                        strColor_R = 100
                        strColor_G = 120
                        strColor_B = 220
                    Case Else
                End Select

                ' Color.FromRgb takes the three components in red, green, blue order and uses full
                ' opacity. Whatever the strColor fields hold is used as the gradient's start
                ' colour.
                myColor.GradientStops.Add(New GradientStop(Color.FromRgb(strColor_R, strColor_G, strColor_B), 0.0))
                myColor.GradientStops.Add(New GradientStop(Colors.White, 1.0))
                ' StartPoint and EndPoint are relative to the menu's bounds. From (0.5, 0) to
                ' (0.5, 1) is therefore a vertical gradient: skin colour at the top, fading to
                ' white at the bottom.
                myColor.StartPoint = New Point(0.5, 0)
                myColor.EndPoint = New Point(0.5, 1)
                myctxMenu.Background = myColor


                '-----------------------------------------------------------
                myExpander.ContextMenu = myctxMenu
                '-----------------------------------------------------------
                Dim mySubdir As FileInfo
                ' myBuItemBefound records whether the group folder holds Gruppe.png or gruppe.png.
                ' Only then does the header become an icon next to text instead of plain text.
                Dim myBuItemBefound As Boolean = False
                Dim myBulletItemDecorator As New BulletDecorator

                Try
                    ' Every PNG in the group folder is listed, but only those two exact names are
                    ' used. If both are present, the one listed later sets the decorator.
                    For Each mySubdir In subdir1.GetFiles("*.png")     'Versuchen Symbole aus Gruppen-Verzeichnissen zu lesen
                        If mySubdir.Name = "Gruppe.png" Or mySubdir.Name = "gruppe.png" Then
                            Dim myImage As New Image()
                            myImage.Width = 24
                            myImage.Height = 24
                            Dim bitmap As New BitmapImage()
                            bitmap.BeginInit()
                            ' The icon is loaded from the absolute file path of the PNG and shown
                            ' at 24 by 24 pixels.
                            bitmap.UriSource = New Uri(mySubdir.FullName)
                            bitmap.EndInit()
                            myImage.Source = bitmap
                            ' In a BulletDecorator the Bullet sits in front of the Child, so the
                            ' icon appears to the left of the text.
                            myBulletItemDecorator.Bullet = myImage

                            Dim myTextBlock As New TextBlock
                            ' Hier den Verzeichnisnamen übersetzen
                            myclsTinCommands = New clsTinCommands
                            ' The header text comes from funGruppenNameTranslate, called with the
                            ' group folder's full path. The plain-text header used when there is
                            ' no icon comes from the same call.
                            myTextBlock.Text = myclsTinCommands.funGruppenNameTranslate(subdir1.FullName)
                            myTextBlock.Margin = New Thickness(10, 0, 0, 0)
                            myTextBlock.VerticalAlignment = VerticalAlignment.Center
                            myBulletItemDecorator.Child = myTextBlock
                            ' FlowDirection is set to LeftToRight on the decorator, which keeps
                            ' the icon on the left even if a parent element uses right-to-left.
                            myBulletItemDecorator.FlowDirection = FlowDirection.LeftToRight
                            myBuItemBefound = True
                        End If
                    Next
                Catch ex As Exception
                    ' Any failure while loading the icon or translating falls back to the
                    ' plain-text header. A decorator that was only partly filled is then not used.
                    myBuItemBefound = False
                End Try
                '-----------------------------------------------------------
                If myBuItemBefound = True Then
                    myExpander.Header = myBulletItemDecorator
                Else
                    myclsTinCommands = New clsTinCommands
                    ' The plain-text header calls the translation again. If it throws here, the
                    ' outer handler ends the first pass.
                    myExpander.Header = myclsTinCommands.funGruppenNameTranslate(subdir1.FullName)
                End If

                ' Tag holds the trimmed group folder path, the same value as the settings item's
                ' Tag.
                myExpander.Tag = subdir1.FullName.Trim
                myExpander.HorizontalAlignment = HorizontalAlignment.Left
                ' Groups start collapsed. The Expanded handler is attached only further down, so
                ' this assignment runs before any handler is on the expander.
                myExpander.IsExpanded = False

                ' The accepted values are the same seven as in the clearing switch, so each value
                ' that got this far has a panel.
                Select Case strSymArt
                    Case "Alle"
                        StackPanelAlle.Children.Add(myExpander)
                    Case "Ar"
                        StackPanelAr.Children.Add(myExpander)
                    Case "Heizung"
                        StackPanelHeizung.Children.Add(myExpander)
                    Case "Luft"
                        StackPanelLuft.Children.Add(myExpander)
                    Case "Wasser"
                        StackPanelWasser.Children.Add(myExpander)
                    Case "Elektro"
                        StackPanelElektro.Children.Add(myExpander)
                    Case "Gas"
                        StackPanelGas.Children.Add(myExpander)
                    Case Else
                        Exit Sub
                End Select

                myWrap_Panel.VerticalAlignment = VerticalAlignment.Stretch
                myWrap_Panel.HorizontalAlignment = HorizontalAlignment.Stretch
                ' The expander is already in the panel when its content is set. The WrapPanel
                ' stretches to the expander's width, so buttons wrap into rows.
                myExpander.Content = myWrap_Panel
                ' subdynamicExpander_Expanded runs each time the user opens this group. The
                ' buttons are all built below in any case, whether or not the group is ever
                ' opened.
                AddHandler myExpander.Expanded, AddressOf subdynamicExpander_Expanded

                '----------------------------------------------------------------------------
                ' dient der Überprüfung auf Prb oder Rfa Datei,  das wird als erstes für das 
                ' gesamt Verzeichnis, falls jedoch einzelne Dateien nicht über eine GEFUNDEN
                ' werden, dann Umbenennung  von *.rfa in prb (03.08.2016)
                '----------------------------------------------------------------------------
                Dim strSuchEndung As String = ".prb"
                '-----------------------------------------------------------------------------------
                '--- Zusatz für Firmenverzeichnisse = Endung ist immer rfa und es wird geprüft --- 
                '--- ob es sich um eine Firmenträgerdatei handelt                             ---
                '-----------------------------------------------------------------------------------
                If blnFirmenverzeichnis = True Then
                    ' In a company folder, files keep their .rfa name and are listed with that
                    ' extension; no renaming happens there.
                    strSuchEndung = ".rfa"
                Else
                    Dim myfiles_prb_rfa As FileInfo()
                    '----------------------------------------------------------------------------
                    '--- Test, ob es sich um eine RFA Programm Datei oder Daten Datei handelt ---
                    '----------------------------------------------------------------------------
                    myfiles_prb_rfa = subdir1.GetFiles("*.rfa")
                    ' In regular groups each .rfa is turned into a .prb with the same base name,
                    ' so the *.prb search below also finds families that were just dropped in as
                    ' .rfa. For example, Pumpe.rfa becomes Pumpe.prb. Only the name changes, so
                    ' the file's stored preview can still be read afterwards.
                    For Each myFile In myfiles_prb_rfa
                        ' The target path is built from the .rfa file's own folder and base name
                        ' plus ".prb", so it always stays in the same group folder.
                        Dim file_prb As String = IO.Path.GetDirectoryName(myFile.FullName) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(myFile.Name) & ".prb"
                        If IO.File.Exists(file_prb) Then
                            Try
                                ' The .rfa is copied over the old .prb first and only then
                                ' deleted, so the .rfa always replaces it. If the copy fails, the
                                ' old .prb stays; if only the delete fails, the .rfa stays and is
                                ' copied again on a later load.
                                IO.File.Copy(myFile.FullName, file_prb, True)
                                IO.File.Delete(myFile.FullName)
                            Catch
                            End Try
                        Else
                            Try
                                ' When there is no .prb yet, a plain rename is enough. If the
                                ' rename fails, for example because the file is locked, the error
                                ' is ignored and the file stays .rfa, so it is not shown on this
                                ' load.
                                IO.File.Move(myFile.FullName, file_prb)
                            Catch
                            End Try

                        End If
                    Next
                End If
                '----------------------------------------------------------------------------
                'wrappanel zb Heizung,Wasser,Lüftung..... Daten einfügen
                Dim subdir2 As FileInfo
                ' Each file with the current extension becomes one button. Files come in the order
                ' GetFiles returns them; they are not sorted here.
                For Each subdir2 In subdir1.GetFiles("*" & strSuchEndung)

                    Dim myButton As New Button
                    ' The button's Tag is the file's full path. The click handler attached further
                    ' down receives the button as its sender, so the path is available there.
                    myButton.Tag = subdir2.FullName

                    Dim myImageFile As String

                    Try
                        Dim xmlpath As String
                        ' The sidecar XML has the family's base name and sits in the same folder.
                        ' For Pumpe.prb it is Pumpe.xml.
                        xmlpath = IO.Path.GetDirectoryName(subdir2.FullName) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(subdir2.Name) & ".xml"

                        ' The default tooltip is the bare file name. It is kept when there is no
                        ' XML file or the XML has no usable name.
                        myButton.ToolTip = IO.Path.GetFileNameWithoutExtension(subdir2.Name)

                        If IO.File.Exists(xmlpath) Then

                            Dim meineXMLffnen As Boolean
                            meineXMLffnen = False
                            ' strRFANameTrans is a class field, so it is reset for every file.
                            ' Otherwise the previous file's name could end up in this tooltip.
                            strRFANameTrans = ""
                            'Wenn Name in XML Datei vorhanden ist 
                            If myclsXML.funXMLWertLesen(xmlpath, "Family", "Name").Trim <> "" Then
                                '---------------------------------------
                                '--- Sprache abfragen Ausgabe Mehrsprachig    
                                '---------------------------------------

                                Select Case strSprache
                                    ' A language-specific name is read only when Family/Name is
                                    ' non-blank. deutsch reads Name, francaise reads Name1,
                                    ' italiano reads Name2, and english reads Name3. Any other
                                    ' strSprache, or a blank Family/Name, leaves strRFANameTrans
                                    ' empty, even if Name1 to Name3 are filled.
                                    Case "deutsch"
                                        strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name").Trim
                                    Case "francaise"
                                        strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name1").Trim
                                    Case "italiano"
                                        strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name2").Trim
                                    Case "english"
                                        strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name3").Trim
                                    Case Else
                                End Select
                            End If

                            If strRFANameTrans <> "" Then
                                ' A translated family name replaces the file name as the first
                                ' tooltip line.
                                myButton.ToolTip = strRFANameTrans
                            End If

                            Dim xmlDoc As New XmlDocument
                            ' The same XML file is now loaded as a whole. A malformed file throws
                            ' here and is swallowed by the catch at the end of this block, leaving
                            ' the tooltip with only its name line.
                            xmlDoc.Load(xmlpath)
                            Dim xmlRoot As XmlNode = xmlDoc.DocumentElement
                            Dim xmlTypeNodes As XmlNodeList
                            ' SelectNodes("Typ") finds only Typ elements directly under the root
                            ' element. Each one adds a line to the tooltip, in document order.
                            xmlTypeNodes = xmlRoot.SelectNodes("Typ")
                            Dim count As Integer
                            For count = 0 To xmlTypeNodes.Count - 1
                                ' Without a translated family name, each type line is the text of
                                ' the Typ element's first child, whatever that child is named. For
                                ' example, a tooltip "Pumpe" and two Typ elements whose first
                                ' children hold DN25 and DN32 give the three lines "Pumpe", "DN25"
                                ' and "DN32". A Typ element with no children throws, and the outer
                                ' catch then drops it and every later type.
                                If strRFANameTrans = "" Then
                                    myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).ChildNodes.ItemOf(0).InnerText
                                Else
                                    ' With a translated family name, each type uses the child
                                    ' element for the current language (Name, Name1, Name2 or
                                    ' Name3). A missing child makes Item return Nothing, so the
                                    ' access throws and the local catch skips only that type.
                                    ' Empty texts are skipped as well.
                                    Select Case strSprache
                                        Case "deutsch"
                                            Try
                                                If xmlTypeNodes(count).Item("Name").InnerText <> "" Then
                                                    myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name").InnerText
                                                End If
                                            Catch
                                            End Try
                                        Case "francaise"
                                            Try
                                                If xmlTypeNodes(count).Item("Name1").InnerText <> "" Then
                                                    myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name1").InnerText
                                                End If
                                            Catch
                                            End Try
                                        Case "italiano"
                                            Try
                                                If xmlTypeNodes(count).Item("Name2").InnerText <> "" Then
                                                    myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name2").InnerText
                                                End If
                                            Catch
                                            End Try
                                        Case "english"
                                            Try
                                                If xmlTypeNodes(count).Item("Name3").InnerText <> "" Then
                                                    myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name3").InnerText
                                                End If
                                            Catch
                                            End Try
                                        Case Else

                                    End Select
                                End If
                            Next
                        End If
                    Catch
                    End Try

                    ' Height is always strButtonSize. Width is set only when an image is shown, so
                    ' a button that shows text sizes itself to its label.
                    myButton.Height = strButtonSize
                    myButton.Background = Brushes.Transparent
                    myButton.Margin = New Thickness(2, 2, 2, 2)

                    ' FindResource throws if BorderlessButton cannot be resolved. That call sits
                    ' outside the per-file catch, so such a failure would end the whole first pass
                    ' through the outer handler.
                    myButton.Style = Me.FindResource("BorderlessButton")
                    ' ClickMode.Press raises Click when the mouse button goes down, so the click
                    ' handler runs as soon as the button is pressed, not on release.
                    myButton.ClickMode = Windows.Controls.ClickMode.Press
                    '-------------------------------------------------------------------------
                    '--- zuerst wird ein Preview gesucht wenn es keinen gibt dann          ---
                    '--- der Eintrag aus dem Verzeichnis erstellt aus dem Embedded Preview ---
                    '-------------------------------------------------------------------------
                    Dim strRFAFile As String = IO.Path.GetDirectoryName(subdir2.FullName) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(subdir2.Name) & strSuchEndung
                    ' A PNG with the family's base name next to the file takes precedence over the
                    ' embedded preview. strRFAFile, built just above, is the file's own path with
                    ' the extension currently searched for.
                    myImageFile = IO.Path.GetDirectoryName(subdir2.FullName) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(subdir2.Name) & ".png"

                    If IO.File.Exists(myImageFile) Then

                        Dim myImage As New Image
                        ' With an image, the button is a square of strButtonSize on each side.
                        myButton.Width = strButtonSize
                        Dim bitmap2 As New BitmapImage()
                        bitmap2.BeginInit()
                        bitmap2.UriSource = New Uri(myImageFile)
                        bitmap2.EndInit()
                        myImage.Source = bitmap2
                        myButton.Content = myImage


                    Else
                        Dim myStorage As Storage
                        ' Without a PNG, the file is opened as structured storage to read its
                        ' stored preview. In regular groups the file is a .prb that used to be a
                        ' .rfa, so the same reader works on it.
                        myStorage = New Storage(strRFAFile)
                        '--------------------------------------------------------------------------
                        '--- wenn keine gültige Datei erkannt wird, Dateiname als Beschriftung ---
                        '--------------------------------------------------------------------------
                        If myStorage.IsInitialized = False Then
                            ' When IsInitialized is false, the file could not be read as a
                            ' storage. The button then shows the file name as text and stays at
                            ' its text width.
                            myButton.Height = strButtonSize
                            myButton.Content = System.IO.Path.GetFileNameWithoutExtension(subdir2.Name)
                        Else

                            Try
                                Dim myImage As New Image

                                myButton.Width = strButtonSize
                                Dim stream As New MemoryStream()
                                ' GetPreviewAsImage returns a GDI+ bitmap. A copy of it is encoded
                                ' as PNG into memory, and both bitmaps are released by the Using
                                ' blocks once the encoding is done.
                                Using myBitmap As System.Drawing.Bitmap = myStorage.ThumbnailImage.GetPreviewAsImage()
                                    Using myBitmap2 As New System.Drawing.Bitmap(myBitmap)
                                        myBitmap2.Save(stream, ImageFormat.Png)
                                    End Using
                                End Using
                                Dim bmp As New BitmapImage()
                                bmp.BeginInit()
                                ' Save leaves the stream positioned at its end. A new MemoryStream
                                ' over ToArray gives BitmapImage a stream that starts at byte zero
                                ' and holds the complete PNG.
                                bmp.StreamSource = New MemoryStream(stream.ToArray())
                                bmp.EndInit()
                                myImage.Source = bmp
                                myButton.Content = myImage
                            Catch
                                ' Any failure while reading or converting the preview falls back
                                ' to the file name as text, just like an unreadable storage.
                                myButton.Height = strButtonSize
                                myButton.Content = System.IO.Path.GetFileNameWithoutExtension(subdir2.Name)
                            End Try

                        End If
                        ' TryCast to IDisposable releases the storage only if its type implements
                        ' that interface; otherwise nothing happens. This runs whether or not the
                        ' preview could be read.
                        Dim myStorageDisposable = TryCast(CObj(myStorage), IDisposable)
                        If myStorageDisposable IsNot Nothing Then myStorageDisposable.Dispose()

                    End If
                    '-------------------------------------------------------------------------
                    Dim myctxMenu2 As New ContextMenu
                    ' Each family button gets its own menu with three placement items. All three
                    ' carry the file path in Tag and share subconAbsetzArt_Click. They differ only
                    ' in header (strToolTip12, strToolTip5, strToolTip6) and icon.
                    Dim myMenuItem As New MenuItem
                    Dim myImage_0 As New Image
                    myMenuItem.Header = strToolTip12
                    myctxMenu2.Items.Add(myMenuItem)
                    Dim myImageSource As ImageSource
                    myImageSource = New BitmapImage(New Uri("/jalvoLor;component/Images/16-SymbolAnreihen.png", UriKind.RelativeOrAbsolute))
                    myImage_0.Stretch = Stretch.Uniform
                    myImage_0.Source = myImageSource
                    myImage_0.Width = 16
                    myImage_0.Height = 16
                    myMenuItem.Tag = subdir2.FullName
                    myMenuItem.Icon = myImage_0
                    ' AllowDrop is set on every placement item and on the button itself, so each
                    ' of them can be a target for drag-and-drop.
                    myMenuItem.AllowDrop = True
                    '-----------------------------------------------------------------------
                    ' Tooltip mit Darstellung für das Anreihen 13.01.2022
                    '-----------------------------------------------------------------------
                    Dim myGrid As New Grid
                    ' The first item's tooltip is a large picture. With both DecodePixelWidth and
                    ' DecodePixelHeight set, it is decoded to exactly 632 by 500 pixels, whatever
                    ' the source's own aspect ratio.
                    Dim myToolTipImage As New Image
                    Dim myBitmapImage As New BitmapImage()
                    myBitmapImage.BeginInit()
                    myBitmapImage.UriSource = New Uri("/jalvoLor;component/Images/500-Anreihen-ToolTip.png", UriKind.RelativeOrAbsolute)
                    myBitmapImage.DecodePixelWidth = 632
                    myBitmapImage.DecodePixelHeight = 500
                    myBitmapImage.EndInit()
                    myToolTipImage.Source = myBitmapImage
                    myGrid.Children.Add(myToolTipImage)
                    myMenuItem.ToolTip = myGrid
                    ' The handler is attached to PreviewMouseLeftButtonDown rather than Click. It
                    ' therefore runs on the tunnelling mouse-down, before the menu item processes
                    ' the press itself.
                    AddHandler myMenuItem.PreviewMouseLeftButtonDown, AddressOf subconAbsetzArt_Click
                    '-----------------------------------------------------------------------
                    ' Relativ
                    '-----------------------------------------------------------------------
                    Dim myMenuItem_1 As New MenuItem
                    Dim myImage_1 As New Image
                    myMenuItem_1.Header = strToolTip5
                    myctxMenu2.Items.Add(myMenuItem_1)

                    Dim myImageSource_1 As ImageSource
                    myImageSource_1 = New BitmapImage(New Uri("/jalvoLor;component/Images/16-SymbolRelatv.png", UriKind.RelativeOrAbsolute))
                    myImage_1.Stretch = Stretch.Uniform
                    myImage_1.Source = myImageSource_1
                    myImage_1.Width = 16
                    myImage_1.Height = 16
                    ' The second item's Tag is the same file path. The handler can tell the items
                    ' apart by sender, because the Tag values are identical.
                    myMenuItem_1.Tag = subdir2.FullName
                    myMenuItem_1.Icon = myImage_1
                    myMenuItem_1.AllowDrop = True
                    AddHandler myMenuItem_1.PreviewMouseLeftButtonDown, AddressOf subconAbsetzArt_Click
                    '-----------------------------------------------------------------------
                    ' Zentrum
                    '-----------------------------------------------------------------------
                    Dim myMenuItem_2 As New MenuItem
                    Dim myImage_2 As New Image
                    myMenuItem_2.Header = strToolTip6
                    myctxMenu2.Items.Add(myMenuItem_2)

                    Dim myImageSource_2 As ImageSource
                    myImageSource_2 = New BitmapImage(New Uri("/jalvoLor;component/Images/16-SymbolZentriert.png", UriKind.RelativeOrAbsolute))
                    myImage_2.Stretch = Stretch.Uniform
                    myImage_2.Source = myImageSource_2
                    myImage_2.Width = 16
                    myImage_2.Height = 16
                    myMenuItem_2.Tag = subdir2.FullName
                    myMenuItem_2.Icon = myImage_2
                    myMenuItem_2.AllowDrop = True
                    AddHandler myMenuItem_2.PreviewMouseLeftButtonDown, AddressOf subconAbsetzArt_Click
                    '-----------------------------------------------------------------------
                    If strSymArt = "Elektro" Then

                    End If

                    ' Kontextmenü
                    System.Windows.Controls.ContextMenuService.SetShowOnDisabled(Me, True)
                    Dim myColor2 As New LinearGradientBrush

                    ' The button menu reuses the strColor values set by this group's colour
                    ' switch, so its gradient matches the group menu.
                    myColor2.GradientStops.Add(New GradientStop(Color.FromRgb(strColor_R, strColor_G, strColor_B), 0.0))
                    myColor2.GradientStops.Add(New GradientStop(Colors.White, 1.0))
                    myColor2.StartPoint = New Point(0.5, 0)
                    myColor2.EndPoint = New Point(0.5, 1)
                    myctxMenu2.Background = myColor2

                    ' Right-clicking the button opens this menu. A left press goes to the click
                    ' handler attached just below.
                    myButton.ContextMenu = myctxMenu2
                    myButton.AllowDrop = True
                    AddHandler myButton.Click, AddressOf subcmdPrB_Click

                    ' Buttons are appended in file order, and the WrapPanel flows them into rows
                    ' as the expander's width allows.
                    myWrap_Panel.Children.Add(myButton)

                Next
                '--------------------------------------------------------------------
                '--- Familien aus dem gleichnamigen Firmen-Gruppenverzeichnis    ---
                '--- zusätzlich in diese Gruppe einfügen                          ---
                '--------------------------------------------------------------------
                If IO.Directory.Exists(myclsINI.Browser_ProgrammPath_Family_Firma(strBrowserGlobalINIPath) & strTrennzeichen & dir.Name & strTrennzeichen & subdir1.Name) Then
                    ' This merge is skipped when the category is already a company folder, because
                    ' the path would point back into the same company tree.
                    If blnFirmenverzeichnis = False Then
                        Dim dirfirmaGruppe As New IO.DirectoryInfo(myclsINI.Browser_ProgrammPath_Family_Firma(strBrowserGlobalINIPath) & strTrennzeichen & dir.Name & strTrennzeichen & subdir1.Name)
                        ' Company files are listed as .rfa and are not renamed to .prb, because
                        ' this loop has no conversion step.
                        For Each subdir2 In dirfirmaGruppe.GetFiles("*.rfa")

                            ' Each company family is built exactly like a regular one: the same
                            ' XML tooltip rules, the same PNG or embedded preview, and the same
                            ' three-item menu.
                            Dim myButton As New Button
                            myButton.Tag = subdir2.FullName

                            Dim myImageFile As String

                            Try
                                Dim xmlpath As String
                                xmlpath = IO.Path.GetDirectoryName(subdir2.FullName) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(subdir2.Name) & ".xml"

                                myButton.ToolTip = IO.Path.GetFileNameWithoutExtension(subdir2.Name)

                                If IO.File.Exists(xmlpath) Then

                                    Dim meineXMLffnen As Boolean
                                    meineXMLffnen = False
                                    ' The shared translated-name field is reset here too, so a
                                    ' regular family's name cannot carry over into a company
                                    ' family's tooltip.
                                    strRFANameTrans = ""
                                    'Wenn Name in XML Datei vorhanden ist 
                                    If myclsXML.funXMLWertLesen(xmlpath, "Family", "Name").Trim <> "" Then
                                        '---------------------------------------
                                        '--- Sprache abfragen Ausgabe Mehrsprachig    
                                        '---------------------------------------

                                        Select Case strSprache
                                            Case "deutsch"
                                                strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name").Trim
                                            Case "francaise"
                                                strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name1").Trim
                                            Case "italiano"
                                                strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name2").Trim
                                            Case "english"
                                                strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name3").Trim
                                            Case Else
                                        End Select
                                    End If

                                    If strRFANameTrans <> "" Then
                                        myButton.ToolTip = strRFANameTrans
                                    End If

                                    Dim xmlDoc As New XmlDocument
                                    xmlDoc.Load(xmlpath)
                                    Dim xmlRoot As XmlNode = xmlDoc.DocumentElement
                                    Dim xmlTypeNodes As XmlNodeList
                                    xmlTypeNodes = xmlRoot.SelectNodes("Typ")
                                    Dim count As Integer
                                    For count = 0 To xmlTypeNodes.Count - 1
                                        If strRFANameTrans = "" Then
                                            myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).ChildNodes.ItemOf(0).InnerText
                                        Else
                                            Select Case strSprache
                                                Case "deutsch"
                                                    Try
                                                        If xmlTypeNodes(count).Item("Name").InnerText <> "" Then
                                                            myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name").InnerText
                                                        End If
                                                    Catch
                                                    End Try
                                                Case "francaise"
                                                    Try
                                                        If xmlTypeNodes(count).Item("Name1").InnerText <> "" Then
                                                            myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name1").InnerText
                                                        End If
                                                    Catch
                                                    End Try
                                                Case "italiano"
                                                    Try
                                                        If xmlTypeNodes(count).Item("Name2").InnerText <> "" Then
                                                            myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name2").InnerText
                                                        End If
                                                    Catch
                                                    End Try
                                                Case "english"
                                                    Try
                                                        If xmlTypeNodes(count).Item("Name3").InnerText <> "" Then
                                                            myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name3").InnerText
                                                        End If
                                                    Catch
                                                    End Try
                                                Case Else

                                            End Select
                                        End If
                                    Next
                                End If
                            Catch
                            End Try

                            myButton.Height = strButtonSize
                            myButton.Background = Brushes.Transparent
                            myButton.Margin = New Thickness(2, 2, 2, 2)

                            myButton.Style = Me.FindResource("BorderlessButton")
                            myButton.ClickMode = Windows.Controls.ClickMode.Press
                            '-------------------------------------------------------------------------
                            '--- zuerst wird ein Preview gesucht wenn es keinen gibt dann          ---
                            '--- der Eintrag aus dem Verzeichnis erstellt aus dem Embedded Preview ---
                            '-------------------------------------------------------------------------
                            Dim strRFAFile As String = IO.Path.GetDirectoryName(subdir2.FullName) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(subdir2.Name) & ".rfa"
                            ' The storage reader opens the .rfa directly, since company files keep
                            ' that extension.
                            myImageFile = IO.Path.GetDirectoryName(subdir2.FullName) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(subdir2.Name) & ".png"

                            If IO.File.Exists(myImageFile) Then

                                Dim myImage As New Image
                                myButton.Width = strButtonSize
                                Dim bitmap2 As New BitmapImage()
                                bitmap2.BeginInit()
                                bitmap2.UriSource = New Uri(myImageFile)
                                bitmap2.EndInit()
                                myImage.Source = bitmap2
                                myButton.Content = myImage

                            Else
                                Dim myStorage As Storage
                                ' If the storage cannot be read, this button falls back to text at
                                ' strButtonSize height, just like regular buttons.
                                myStorage = New Storage(strRFAFile)
                                '--------------------------------------------------------------------------
                                '--- wenn keine gültige Datei erkannt wird, Dateiname als Beschriftung ---
                                '--------------------------------------------------------------------------
                                If myStorage.IsInitialized = False Then
                                    myButton.Height = strButtonSize
                                    myButton.Content = System.IO.Path.GetFileNameWithoutExtension(subdir2.Name)
                                Else

                                    Try
                                        Dim myImage As New Image

                                        myButton.Width = strButtonSize
                                        Dim stream As New MemoryStream()
                                        Using myBitmap As System.Drawing.Bitmap = myStorage.ThumbnailImage.GetPreviewAsImage()
                                            Using myBitmap2 As New System.Drawing.Bitmap(myBitmap)
                                                myBitmap2.Save(stream, ImageFormat.Png)
                                            End Using
                                        End Using
                                        Dim bmp As New BitmapImage()
                                        bmp.BeginInit()
                                        bmp.StreamSource = New MemoryStream(stream.ToArray())
                                        bmp.EndInit()
                                        myImage.Source = bmp
                                        myButton.Content = myImage
                                    Catch
                                        myButton.Height = strButtonSize
                                        myButton.Content = System.IO.Path.GetFileNameWithoutExtension(subdir2.Name)
                                    End Try

                                End If
                                Dim myStorageDisposable = TryCast(CObj(myStorage), IDisposable)
                                If myStorageDisposable IsNot Nothing Then myStorageDisposable.Dispose()

                            End If
                            '-------------------------------------------------------------------------
                            Dim myctxMenu2 As New ContextMenu
                            Dim myMenuItem As New MenuItem
                            Dim myImage_0 As New Image
                            myMenuItem.Header = strToolTip12
                            myctxMenu2.Items.Add(myMenuItem)
                            Dim myImageSource As ImageSource
                            myImageSource = New BitmapImage(New Uri("/jalvoLor;component/Images/16-SymbolAnreihen.png", UriKind.RelativeOrAbsolute))
                            myImage_0.Stretch = Stretch.Uniform
                            myImage_0.Source = myImageSource
                            myImage_0.Width = 16
                            myImage_0.Height = 16
                            myMenuItem.Tag = subdir2.FullName
                            myMenuItem.Icon = myImage_0
                            myMenuItem.AllowDrop = True
                            '-----------------------------------------------------------------------
                            ' Tooltip mit Darstellung für das Anreihen 13.01.2022
                            '-----------------------------------------------------------------------
                            Dim myGrid As New Grid
                            Dim myToolTipImage As New Image
                            Dim myBitmapImage As New BitmapImage()
                            myBitmapImage.BeginInit()
                            myBitmapImage.UriSource = New Uri("/jalvoLor;component/Images/500-Anreihen-ToolTip.png", UriKind.RelativeOrAbsolute)
                            myBitmapImage.DecodePixelWidth = 632
                            myBitmapImage.DecodePixelHeight = 500
                            myBitmapImage.EndInit()
                            myToolTipImage.Source = myBitmapImage
                            myGrid.Children.Add(myToolTipImage)
                            myMenuItem.ToolTip = myGrid
                            ' The company button's first menu item shares the same placement
                            ' handler and large tooltip picture as regular buttons.
                            AddHandler myMenuItem.PreviewMouseLeftButtonDown, AddressOf subconAbsetzArt_Click
                            '-----------------------------------------------------------------------
                            ' Relativ
                            '-----------------------------------------------------------------------
                            Dim myMenuItem_1 As New MenuItem
                            Dim myImage_1 As New Image
                            myMenuItem_1.Header = strToolTip5
                            myctxMenu2.Items.Add(myMenuItem_1)

                            Dim myImageSource_1 As ImageSource
                            myImageSource_1 = New BitmapImage(New Uri("/jalvoLor;component/Images/16-SymbolRelatv.png", UriKind.RelativeOrAbsolute))
                            myImage_1.Stretch = Stretch.Uniform
                            myImage_1.Source = myImageSource_1
                            myImage_1.Width = 16
                            myImage_1.Height = 16
                            myMenuItem_1.Tag = subdir2.FullName
                            myMenuItem_1.Icon = myImage_1
                            myMenuItem_1.AllowDrop = True
                            AddHandler myMenuItem_1.PreviewMouseLeftButtonDown, AddressOf subconAbsetzArt_Click
                            '-----------------------------------------------------------------------
                            ' Zentrum
                            '-----------------------------------------------------------------------
                            Dim myMenuItem_2 As New MenuItem
                            Dim myImage_2 As New Image
                            myMenuItem_2.Header = strToolTip6
                            myctxMenu2.Items.Add(myMenuItem_2)

                            Dim myImageSource_2 As ImageSource
                            myImageSource_2 = New BitmapImage(New Uri("/jalvoLor;component/Images/16-SymbolZentriert.png", UriKind.RelativeOrAbsolute))
                            myImage_2.Stretch = Stretch.Uniform
                            myImage_2.Source = myImageSource_2
                            myImage_2.Width = 16
                            myImage_2.Height = 16
                            myMenuItem_2.Tag = subdir2.FullName
                            myMenuItem_2.Icon = myImage_2
                            myMenuItem_2.AllowDrop = True
                            AddHandler myMenuItem_2.PreviewMouseLeftButtonDown, AddressOf subconAbsetzArt_Click
                            '-----------------------------------------------------------------------
                            If strSymArt = "Elektro" Then

                            End If

                            ' Kontextmenü Firmen
                            System.Windows.Controls.ContextMenuService.SetShowOnDisabled(Me, True)
                            Dim myColor2 As New LinearGradientBrush

                            myColor2.GradientStops.Add(New GradientStop(Color.FromRgb(strColor_R, strColor_G, strColor_B), 0.0))
                            myColor2.GradientStops.Add(New GradientStop(Colors.White, 1.0))
                            myColor2.StartPoint = New Point(0.5, 0)
                            myColor2.EndPoint = New Point(0.5, 1)
                            myctxMenu2.Background = myColor2

                            myButton.ContextMenu = myctxMenu2
                            myButton.AllowDrop = True
                            ' Company buttons use the same click handler. Their Tag path ends in
                            ' .rfa rather than .prb.
                            AddHandler myButton.Click, AddressOf subcmdPrB_Click

                            ' Company buttons are appended after all the group's own buttons, in
                            ' the order GetFiles returns them.
                            myWrap_Panel.Children.Add(myButton)

                        Next
                    End If
                End If
            Next
        Catch ex As Exception

            ' This catches anything from the first pass, including a failing GetDirectories or a
            ' missing button style. The message is shown and the method goes on to the company
            ' pass.
            MsgBox(ex.Message)
        End Try

        '=============== Ab hier Firmenkataloge ===========================
        '--------------------------------------------------------------------
        '--- Prüfen ob für diesen Verzeichnisnamen ein Firmen-Verzeicnis ---
        '--- vorhanden ist und die Daten hinzufügen 02.09.2020           ----
        '--- Zur Zeit nur für Familie keine Gruppendatei Prb möglich     ---
        '--------------------------------------------------------------------
        Try

            ' The second pass runs for regular categories only. Groups that exist only in the
            ' company folder with the same category name get their own expanders, added after all
            ' regular groups.
            If blnFirmenverzeichnis = False Then
                ' The company category is found by dir.Name, so after a translation it is the
                ' translated name that has to exist under the company root.
                If IO.Directory.Exists(myclsINI.Browser_ProgrammPath_Family_Firma(strBrowserGlobalINIPath) & strTrennzeichen & dir.Name) Then
                    Dim dirfirma As New IO.DirectoryInfo(myclsINI.Browser_ProgrammPath_Family_Firma(strBrowserGlobalINIPath) & strTrennzeichen & dir.Name)

                    '----------------------------------------------------------------------------
                    '--- Sortieren der Verzeichnisse nach Namen ---
                    '----------------------------------------------------------------------------

                    subdirs = dirfirma.GetDirectories()

                    ' The same comparer orders the company-only groups among themselves. They
                    ' still come after every regular group in the panel.
                    Array.Sort(subdirs, New myDirComparer())
                    For Each subdir1 In subdirs
                        ' A company group whose name also exists as a regular group under
                        ' Browser_ProgrammPath_Family was already merged into that group's
                        ' expander in the first pass. It is skipped here so it does not get a
                        ' second expander; only groups without a regular counterpart go on.
                        If Not IO.Directory.Exists(myclsINI.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & dir.Name & strTrennzeichen & subdir1.Name) Then
                            ' The reserved names are checked only for company-only groups. A
                            ' reserved name that exists in both trees has already been skipped by
                            ' the check above.
                            If subdir1.Name = "ZZ00" Then   ' = Filterverzeichnis 1,2 und 3        
                                Continue For
                            End If
                            '-----
                            If subdir1.Name = "ZZ01" Then    ' = Filterverzeichnis 4,5        
                                Continue For
                            End If
                            '-----
                            If subdir1.Name = "ZZ02" Then   ' = zur Zeit nicht vergeben        
                                Continue For
                            End If
                            ' Company-only groups get the same expander, group menu and gradient
                            ' setup as regular groups.
                            Dim myExpander As New Expander
                            Dim myWrap_Panel As New WrapPanel

                            '----------------------------------------------------------
                            '---------- Kontextmenue 07.04.2020 -----------------------
                            '----------------------------------------------------------
                            Dim myctxMenu As New ContextMenu
                            '-----------------------------------------------------------
                            Dim myMenuItem1 As New MenuItem
                            Dim myImageSource1 As ImageSource
                            Dim myImage1 As New Image

                            myMenuItem1.Header = strToolTip2
                            AddHandler myMenuItem1.Click, AddressOf subExpanderOpen_Click
                            myctxMenu.Items.Add(myMenuItem1)

                            myImageSource1 = New BitmapImage(New Uri("/jalvoLor;component/Images/ExpandOpen.png", UriKind.RelativeOrAbsolute))
                            myImage1.Stretch = Stretch.Uniform
                            myImage1.Source = myImageSource1
                            myImage1.Width = 16
                            myImage1.Height = 16
                            myMenuItem1.Tag = "ExpandOpen"
                            myMenuItem1.Icon = myImage1
                            '-----------------------------------------------------------
                            Dim myMenuItem2 As New MenuItem
                            Dim myImageSource2 As ImageSource
                            Dim myImage2 As New Image

                            myMenuItem2.Header = strToolTip1
                            AddHandler myMenuItem2.Click, AddressOf subExpanderClose_Click
                            myctxMenu.Items.Add(myMenuItem2)

                            myImageSource2 = New BitmapImage(New Uri("/jalvoLor;component/Images/ExpandClose.png", UriKind.RelativeOrAbsolute))
                            myImage2.Stretch = Stretch.Uniform
                            myImage2.Source = myImageSource2
                            myImage2.Width = 16
                            myImage2.Height = 16
                            myMenuItem2.Tag = "ExpandClose"
                            myMenuItem2.Icon = myImage2
                            '-----------------------------------------------------------
                            'Einstellungen
                            '-----------------------------------------------------------
                            Dim myMenuItem4 As New MenuItem
                            Dim myImageSource4 As ImageSource
                            Dim myImage4 As New Image

                            myMenuItem4.Header = strToolTip3
                            AddHandler myMenuItem4.Click, AddressOf subconGruppeOption_Click
                            myctxMenu.Items.Add(myMenuItem4)

                            myImageSource4 = New BitmapImage(New Uri("/jalvoLor;component/Images/64-setting.png", UriKind.RelativeOrAbsolute))
                            myImage4.Stretch = Stretch.Uniform
                            myImage4.Source = myImageSource4
                            myImage4.Width = 16
                            myImage4.Height = 16
                            ' The settings item's Tag is the company group folder's path, because
                            ' subdir1 now comes from the company tree.
                            myMenuItem4.Tag = subdir1.FullName.Trim
                            myMenuItem4.Icon = myImage4
                            '-----------------------------------------------------------
                            'Einstellungen beenden
                            '-----------------------------------------------------------

                            ' Kontextmenü OFFEN Firmen
                            System.Windows.Controls.ContextMenuService.SetShowOnDisabled(Me, True)
                            Dim myColor As New LinearGradientBrush

                            ' The colour mapping is identical to the one in the first pass. With
                            ' the same skin value it gives the same start colour.
                            Select Case strSkinSystemColor
                                Case "5"
                                    strColor_R = 157
                                    strColor_G = 177
                                    strColor_B = 83
                                Case "6"
                                    strColor_R = 14
                                    strColor_G = 118
                                    strColor_B = 147
                                Case "7"
                                    strColor_R = 199
                                    strColor_G = 112
                                    strColor_B = 112
                                Case "8"
                                    strColor_R = 186
                                    strColor_G = 124
                                    strColor_B = 205
                                Case "9"
                                    strColor_R = 100
                                    strColor_G = 120
                                    strColor_B = 220
                                Case Else
                            End Select

                            myColor.GradientStops.Add(New GradientStop(Color.FromRgb(strColor_R, strColor_G, strColor_B), 0.0))
                            myColor.GradientStops.Add(New GradientStop(Colors.White, 1.0))
                            myColor.StartPoint = New Point(0.5, 0)
                            myColor.EndPoint = New Point(0.5, 1)
                            myctxMenu.Background = myColor


                            '-----------------------------------------------------------
                            myExpander.ContextMenu = myctxMenu
                            '-----------------------------------------------------------
                            Dim mySubdir As FileInfo
                            Dim myBuItemBefound As Boolean = False
                            Dim myBulletItemDecorator As New BulletDecorator

                            Try
                                For Each mySubdir In subdir1.GetFiles("*.png")     'Versuchen Symbole aus Gruppen-Verzeichnissen zu lesen
                                    If mySubdir.Name = "Gruppe.png" Or mySubdir.Name = "gruppe.png" Then
                                        Dim myImage As New Image()
                                        myImage.Width = 24
                                        myImage.Height = 24
                                        Dim bitmap As New BitmapImage()
                                        bitmap.BeginInit()
                                        bitmap.UriSource = New Uri(mySubdir.FullName)
                                        bitmap.EndInit()
                                        myImage.Source = bitmap
                                        myBulletItemDecorator.Bullet = myImage

                                        Dim myTextBlock As New TextBlock
                                        ' The header text is the folder name itself, trimmed, with
                                        ' no translation call. Regular groups translate their
                                        ' header instead.
                                        myTextBlock.Text = subdir1.Name.Trim
                                        myTextBlock.Margin = New Thickness(10, 0, 0, 0)
                                        myTextBlock.VerticalAlignment = VerticalAlignment.Center
                                        myBulletItemDecorator.Child = myTextBlock
                                        myBulletItemDecorator.FlowDirection = FlowDirection.LeftToRight
                                        myBuItemBefound = True
                                    End If
                                Next
                            Catch
                                ' If the icon fails to load, the header falls back to the trimmed
                                ' folder name below.
                                myBuItemBefound = False
                            End Try
                            '-----------------------------------------------------------
                            If myBuItemBefound = True Then
                                myExpander.Header = myBulletItemDecorator
                            Else
                                ' Without Gruppe.png, the header is the untranslated, trimmed
                                ' folder name as well.
                                myExpander.Header = subdir1.Name.Trim
                            End If

                            ' Tag holds the company group's trimmed path, so the Expanded handler
                            ' sees a path in the company tree.
                            myExpander.Tag = subdir1.FullName.Trim
                            myExpander.HorizontalAlignment = HorizontalAlignment.Left
                            myExpander.IsExpanded = False

                            Select Case strSymArt
                                Case "Alle"
                                    StackPanelAlle.Children.Add(myExpander)
                                Case "Ar"
                                    StackPanelAr.Children.Add(myExpander)
                                Case "Heizung"
                                    StackPanelHeizung.Children.Add(myExpander)
                                Case "Luft"
                                    StackPanelLuft.Children.Add(myExpander)
                                Case "Wasser"
                                    StackPanelWasser.Children.Add(myExpander)
                                Case "Elektro"
                                    StackPanelElektro.Children.Add(myExpander)
                                Case "Gas"
                                    StackPanelGas.Children.Add(myExpander)
                                Case Else
                                    ' The same seven values are accepted here as in the clearing
                                    ' switch.
                                    Exit Sub
                            End Select

                            myWrap_Panel.VerticalAlignment = VerticalAlignment.Stretch
                            myWrap_Panel.HorizontalAlignment = HorizontalAlignment.Stretch
                            myExpander.Content = myWrap_Panel
                            ' The Expanded handler is the same as for regular groups. It is
                            ' attached after the content is set, exactly as in the first pass.
                            AddHandler myExpander.Expanded, AddressOf subdynamicExpander_Expanded

                            ' Company-only groups list .rfa files, and this pass has no .prb
                            ' conversion.
                            Dim myEndung As String = ".rfa"

                            '----------------------------------------------------------------------------
                            'wrappanel zb Heizung,Wasser,Lüftung..... Daten einfügen
                            Dim subdir2 As FileInfo
                            ' Each .rfa in the company-only group becomes one button, in the order
                            ' GetFiles returns the files.
                            For Each subdir2 In subdir1.GetFiles("*" & myEndung)

                                Dim myButton As New Button
                                myButton.Tag = subdir2.FullName

                                Dim myImageFile As String

                                Try
                                    Dim xmlpath As String
                                    xmlpath = IO.Path.GetDirectoryName(subdir2.FullName) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(subdir2.Name) & ".xml"

                                    myButton.ToolTip = IO.Path.GetFileNameWithoutExtension(subdir2.Name)

                                    If IO.File.Exists(xmlpath) Then

                                        Dim meineXMLffnen As Boolean
                                        meineXMLffnen = False
                                        ' The shared translated-name field is cleared for each
                                        ' company file before its XML is read.
                                        strRFANameTrans = ""
                                        'Wenn Name in XML Datei vorhanden ist 
                                        If myclsXML.funXMLWertLesen(xmlpath, "Family", "Name").Trim <> "" Then
                                            '---------------------------------------
                                            '--- Sprache abfragen Ausgabe Mehrsprachig    
                                            '---------------------------------------

                                            Select Case strSprache
                                                Case "deutsch"
                                                    strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name").Trim
                                                Case "francaise"
                                                    strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name1").Trim
                                                Case "italiano"
                                                    strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name2").Trim
                                                Case "english"
                                                    strRFANameTrans = myclsXML.funXMLWertLesen(xmlpath, "Family", "Name3").Trim
                                                Case Else
                                            End Select
                                        End If

                                        If strRFANameTrans <> "" Then
                                            myButton.ToolTip = strRFANameTrans
                                        End If

                                        Dim xmlDoc As New XmlDocument
                                        xmlDoc.Load(xmlpath)
                                        Dim xmlRoot As XmlNode = xmlDoc.DocumentElement
                                        Dim xmlTypeNodes As XmlNodeList
                                        xmlTypeNodes = xmlRoot.SelectNodes("Typ")
                                        Dim count As Integer
                                        For count = 0 To xmlTypeNodes.Count - 1
                                            If strRFANameTrans = "" Then
                                                ' The type lines follow the same rules as in the
                                                ' first pass: the first child's text when there is
                                                ' no translated name, otherwise the child for the
                                                ' current language.
                                                myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).ChildNodes.ItemOf(0).InnerText
                                            Else
                                                Select Case strSprache
                                                    Case "deutsch"
                                                        Try
                                                            If xmlTypeNodes(count).Item("Name").InnerText <> "" Then
                                                                myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name").InnerText
                                                            End If
                                                        Catch
                                                        End Try
                                                    Case "francaise"
                                                        Try
                                                            If xmlTypeNodes(count).Item("Name1").InnerText <> "" Then
                                                                myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name1").InnerText
                                                            End If
                                                        Catch
                                                        End Try
                                                    Case "italiano"
                                                        Try
                                                            If xmlTypeNodes(count).Item("Name2").InnerText <> "" Then
                                                                myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name2").InnerText
                                                            End If
                                                        Catch
                                                        End Try
                                                    Case "english"
                                                        Try
                                                            If xmlTypeNodes(count).Item("Name3").InnerText <> "" Then
                                                                myButton.ToolTip = myButton.ToolTip & vbCrLf & xmlTypeNodes(count).Item("Name3").InnerText
                                                            End If
                                                        Catch
                                                        End Try
                                                    Case Else

                                                End Select
                                            End If
                                        Next
                                    End If
                                Catch
                                End Try

                                myButton.Height = strButtonSize
                                myButton.Background = Brushes.Transparent
                                myButton.Margin = New Thickness(2, 2, 2, 2)

                                ' The style lookup is the same as above. If it fails here, the
                                ' company pass's outer handler stops the rest of that pass.
                                myButton.Style = Me.FindResource("BorderlessButton")
                                myButton.ClickMode = Windows.Controls.ClickMode.Press
                                '-------------------------------------------------------------------------
                                '--- zuerst wird ein Preview gesucht wenn es keinen gibt dann          ---
                                '--- der Eintrag aus dem Verzeichnis erstellt aus dem Embedded Preview ---
                                '-------------------------------------------------------------------------
                                Dim strRFAFile As String = IO.Path.GetDirectoryName(subdir2.FullName) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(subdir2.Name) & myEndung
                                ' A same-named PNG next to the .rfa takes precedence over the
                                ' preview stored in the file.
                                myImageFile = IO.Path.GetDirectoryName(subdir2.FullName) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(subdir2.Name) & ".png"

                                If IO.File.Exists(myImageFile) Then

                                    Dim myImage As New Image
                                    ' With a PNG, the width is strButtonSize, the same as in the
                                    ' first pass.
                                    myButton.Width = strButtonSize
                                    Dim bitmap2 As New BitmapImage()
                                    bitmap2.BeginInit()
                                    bitmap2.UriSource = New Uri(myImageFile)
                                    bitmap2.EndInit()
                                    myImage.Source = bitmap2
                                    myButton.Content = myImage


                                Else
                                    Dim myStorage As Storage
                                    myStorage = New Storage(strRFAFile)
                                    '--------------------------------------------------------------------------
                                    '--- wenn keine gültige Datei erkannt wird, Dateiname als Beschriftung ---
                                    '--------------------------------------------------------------------------
                                    If myStorage.IsInitialized = False Then
                                        ' When the storage cannot be read, this pass uses a fixed
                                        ' height of 32 rather than strButtonSize for the text
                                        ' fallback.
                                        myButton.Height = 32
                                        myButton.Content = System.IO.Path.GetFileNameWithoutExtension(subdir2.Name)
                                    Else

                                        Try
                                            Dim myImage As New Image

                                            ' After a successful preview read, this pass uses a
                                            ' fixed width of 64. Only the PNG branch uses
                                            ' strButtonSize for the width.
                                            myButton.Width = 64
                                            Dim stream As New MemoryStream()
                                            Using myBitmap As System.Drawing.Bitmap = myStorage.ThumbnailImage.GetPreviewAsImage()
                                                Using myBitmap2 As New System.Drawing.Bitmap(myBitmap)
                                                    myBitmap2.Save(stream, ImageFormat.Png)
                                                End Using
                                            End Using
                                            Dim bmp As New BitmapImage()
                                            bmp.BeginInit()
                                            ' As above, a fresh stream over the encoded bytes
                                            ' gives BitmapImage data that starts at position zero.
                                            bmp.StreamSource = New MemoryStream(stream.ToArray())
                                            bmp.EndInit()
                                            myImage.Source = bmp
                                            myButton.Content = myImage
                                        Catch
                                            ' If the preview conversion fails, the fallback again
                                            ' uses a fixed height of 32 and the file name as text.
                                            myButton.Height = 32
                                            myButton.Content = System.IO.Path.GetFileNameWithoutExtension(subdir2.Name)
                                        End Try

                                    End If
                                    ' The storage is released when its type is disposable, whether
                                    ' the preview was read or not.
                                    Dim myStorageDisposable = TryCast(CObj(myStorage), IDisposable)
                                    If myStorageDisposable IsNot Nothing Then myStorageDisposable.Dispose()

                                End If
                                '-------------------------------------------------------------------------
                                Dim myctxMenu2 As New ContextMenu
                                Dim myMenuItem As New MenuItem
                                Dim myImage_0 As New Image
                                myMenuItem.Header = strToolTip12
                                myctxMenu2.Items.Add(myMenuItem)
                                Dim myImageSource As ImageSource
                                myImageSource = New BitmapImage(New Uri("/jalvoLor;component/Images/16-SymbolAnreihen.png", UriKind.RelativeOrAbsolute))
                                myImage_0.Stretch = Stretch.Uniform
                                myImage_0.Source = myImageSource
                                myImage_0.Width = 16
                                myImage_0.Height = 16
                                ' The placement items carry the .rfa path of the company file in
                                ' Tag.
                                myMenuItem.Tag = subdir2.FullName
                                myMenuItem.Icon = myImage_0
                                myMenuItem.AllowDrop = True

                                '-----------------------------------------------------------------------
                                ' Tooltip mit Darstellung für das Anreihen 13.01.2022
                                '-----------------------------------------------------------------------
                                Dim myGrid As New Grid
                                Dim myToolTipImage As New Image
                                Dim myBitmapImage As New BitmapImage()
                                myBitmapImage.BeginInit()
                                myBitmapImage.UriSource = New Uri("/jalvoLor;component/Images/500-Anreihen-ToolTip.png", UriKind.RelativeOrAbsolute)
                                ' The tooltip picture is decoded at the same fixed 632 by 500
                                ' pixels as in the first pass.
                                myBitmapImage.DecodePixelWidth = 632
                                myBitmapImage.DecodePixelHeight = 500
                                myBitmapImage.EndInit()
                                myToolTipImage.Source = myBitmapImage
                                myGrid.Children.Add(myToolTipImage)
                                myMenuItem.ToolTip = myGrid
                                AddHandler myMenuItem.PreviewMouseLeftButtonDown, AddressOf subconAbsetzArt_Click
                                '-----------------------------------------------------------------------
                                ' Relativ
                                '-----------------------------------------------------------------------
                                Dim myMenuItem_1 As New MenuItem
                                Dim myImage_1 As New Image
                                myMenuItem_1.Header = strToolTip5
                                myctxMenu2.Items.Add(myMenuItem_1)

                                Dim myImageSource_1 As ImageSource
                                myImageSource_1 = New BitmapImage(New Uri("/jalvoLor;component/Images/16-SymbolRelatv.png", UriKind.RelativeOrAbsolute))
                                myImage_1.Stretch = Stretch.Uniform
                                myImage_1.Source = myImageSource_1
                                myImage_1.Width = 16
                                myImage_1.Height = 16
                                myMenuItem_1.Tag = subdir2.FullName
                                myMenuItem_1.Icon = myImage_1
                                myMenuItem_1.AllowDrop = True
                                AddHandler myMenuItem_1.PreviewMouseLeftButtonDown, AddressOf subconAbsetzArt_Click
                                '-----------------------------------------------------------------------
                                ' Zentrum
                                '-----------------------------------------------------------------------
                                Dim myMenuItem_2 As New MenuItem
                                Dim myImage_2 As New Image
                                myMenuItem_2.Header = strToolTip6
                                myctxMenu2.Items.Add(myMenuItem_2)

                                Dim myImageSource_2 As ImageSource
                                myImageSource_2 = New BitmapImage(New Uri("/jalvoLor;component/Images/16-SymbolZentriert.png", UriKind.RelativeOrAbsolute))
                                myImage_2.Stretch = Stretch.Uniform
                                myImage_2.Source = myImageSource_2
                                myImage_2.Width = 16
                                myImage_2.Height = 16
                                myMenuItem_2.Tag = subdir2.FullName
                                myMenuItem_2.Icon = myImage_2
                                myMenuItem_2.AllowDrop = True
                                AddHandler myMenuItem_2.PreviewMouseLeftButtonDown, AddressOf subconAbsetzArt_Click
                                '-----------------------------------------------------------------------
                                If strSymArt = "Elektro" Then

                                End If

                                ' Kontextmenü Firmen Beschriftung eintragen
                                System.Windows.Controls.ContextMenuService.SetShowOnDisabled(Me, True)
                                Dim myColor2 As New LinearGradientBrush

                                ' The button menu gradient reuses the colour just set by this
                                ' company group's switch.
                                myColor2.GradientStops.Add(New GradientStop(Color.FromRgb(strColor_R, strColor_G, strColor_B), 0.0))
                                myColor2.GradientStops.Add(New GradientStop(Colors.White, 1.0))
                                myColor2.StartPoint = New Point(0.5, 0)
                                myColor2.EndPoint = New Point(0.5, 1)
                                myctxMenu2.Background = myColor2

                                myButton.ContextMenu = myctxMenu2
                                myButton.AllowDrop = True
                                ' As in the first pass, the click handler receives the button,
                                ' whose Tag is the .rfa path.
                                AddHandler myButton.Click, AddressOf subcmdPrB_Click

                                ' Company-only buttons fill their own group's WrapPanel, which
                                ' belongs to an expander added after the regular groups.
                                myWrap_Panel.Children.Add(myButton)

                            Next

                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Errors in the company pass are reported. Expanders already added for company-only
            ' groups stay in the panel.
            MsgBox(ex.Message)
        End Try

    End Sub
End Class
