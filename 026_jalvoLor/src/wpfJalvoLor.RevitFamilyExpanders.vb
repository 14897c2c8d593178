' Builds and drives a Revit family browser in this control. subRevitFamilyExpanderLoad reads the
' FamilySymbol elements of rap_Document and groups them by category. It shows one sorted Expander
' per category in StackPanelRevitFamily, and each expander holds one preview button per family.
' The expanders' context menus call the expand-all and collapse-all handlers, which act on
' whichever tab RibbonTLP has selected. Family buttons, menu items and three electrical ribbon
' buttons store a name and a command code in shared fields (strRFAName, strDragCommands,
' strFamilyArt), then start a WPF drag and afterwards a Revit drag with a LoadedFamilyDropHandler.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Rebuilds the family panel from scratch in two passes over the same collector. The first pass
    ''' gathers the distinct category names. The second pass, run once per category, keeps the first
    ''' symbol met for each family name and turns it into a button. With 5 categories and 200
    ''' symbols the collector is walked 1 + 5 times, plus once more per family when type tooltips
    ''' are on.
    ''' </summary>
    Sub subRevitFamilyExpanderLoad()
        Dim cINI As New clsINI
        Try
            ' Emptying the panel first means a repeated load replaces the expanders instead of
            ' appending a second set.
            StackPanelRevitFamily.Children.Clear()
        Catch
        End Try

        Dim colFamilien As New Autodesk.Revit.DB.FilteredElementCollector(rap_Document)
        Dim fam As Autodesk.Revit.DB.FamilySymbol = Nothing
        ' Only FamilySymbol elements (loadable family types) are kept, so the loops below cast
        ' every element to that class.
        colFamilien.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))

        Dim arrayCat() As Object = Nothing
        Dim intArrayCat As Integer = 0
        Dim boolArrayCat As Boolean = False
        ' Symbols without a category are skipped. Each new category name is appended after a
        ' linear search of arrayCat, growing the array by one slot. For symbols in categories
        ' Doors, Doors, Walls, the array ends as {Doors, Walls}.
        For Each e As Autodesk.Revit.DB.FamilySymbol In colFamilien
            ' The found flag is reset for every symbol, so one match does not suppress the names
            ' that follow.
            boolArrayCat = False
            fam = e
            If Not fam.Category Is Nothing Then
                If arrayCat Is Nothing Then
                    ReDim Preserve arrayCat(intArrayCat)
                    arrayCat(intArrayCat) = fam.Category.Name
                    intArrayCat += 1
                Else
                    For i As Integer = 0 To arrayCat.Length - 1
                        If arrayCat(i) = fam.Category.Name Then
                            boolArrayCat = True
                            Exit For
                        End If
                    Next
                    If boolArrayCat = False Then
                        ReDim Preserve arrayCat(intArrayCat)
                        arrayCat(intArrayCat) = fam.Category.Name
                        intArrayCat += 1
                    End If
                End If

            End If
        Next
        ' When no symbol has a category, nothing is added and the panel stays empty.
        If arrayCat Is Nothing Then Exit Sub
        ' Sorting with the default comparer puts the expanders in category-name order, independent
        ' of document order.
        Array.Sort(arrayCat)

        For i As Integer = 0 To arrayCat.Length - 1


            Dim exp As New Expander
            Dim wrp As New WrapPanel
            Dim cmExpander As New ContextMenu
            Dim cmiExpanderOpen As New MenuItem
            Dim imgExpanderOpen As New Image
            ' The three menu items call the expand-all, collapse-all and group-options handlers.
            ' Their headers come from the shared tooltip strings.
            cmiExpanderOpen.Header = strToolTip2
            AddHandler cmiExpanderOpen.Click, AddressOf subExpanderOpen_Click
            cmExpander.Items.Add(cmiExpanderOpen)
            ' Pack URIs load the menu icons from the jalvoLor assembly's embedded resources.
            Dim imgSource As New System.Windows.Media.Imaging.BitmapImage(New Uri("/jalvoLor;component/Images/ExpandOpen.png", UriKind.RelativeOrAbsolute))
            imgExpanderOpen.Stretch = Stretch.Uniform
            imgExpanderOpen.Source = imgSource
            imgExpanderOpen.Width = 16
            imgExpanderOpen.Height = 16
            cmiExpanderOpen.Tag = "ExpandOpen"
            cmiExpanderOpen.Icon = imgExpanderOpen

            Dim cmiExpanderClose As New MenuItem
            Dim imgExpanderClose As New Image
            cmiExpanderClose.Header = strToolTip1
            AddHandler cmiExpanderClose.Click, AddressOf subExpanderClose_Click
            cmExpander.Items.Add(cmiExpanderClose)
            Dim imgSource1 As New System.Windows.Media.Imaging.BitmapImage(New Uri("/jalvoLor;component/Images/ExpandClose.png", UriKind.RelativeOrAbsolute))
            imgExpanderClose.Stretch = Stretch.Uniform
            imgExpanderClose.Source = imgSource1
            imgExpanderClose.Width = 16
            imgExpanderClose.Height = 16
            cmiExpanderClose.Tag = "ExpandClose"
            cmiExpanderClose.Icon = imgExpanderClose

            Dim cmiGruppeOptionen As New MenuItem
            Dim imgGruppeOptionen As New Image
            cmiGruppeOptionen.Header = strToolTip3
            AddHandler cmiGruppeOptionen.Click, AddressOf subconGruppeOption_Click
            cmExpander.Items.Add(cmiGruppeOptionen)
            Dim imgSource2 As New System.Windows.Media.Imaging.BitmapImage(New Uri("/jalvoLor;component/Images/64-setting.png", UriKind.RelativeOrAbsolute))
            imgGruppeOptionen.Stretch = Stretch.Uniform
            imgGruppeOptionen.Source = imgSource2
            imgGruppeOptionen.Width = 16
            imgGruppeOptionen.Height = 16
            cmiGruppeOptionen.Icon = imgGruppeOptionen

            ' This attached property is set on the control itself, not on the menu, so context
            ' menus can still open while the control is disabled.
            ContextMenuService.SetShowOnDisabled(Me, True)
            Dim linearGradientBrush As New System.Windows.Media.LinearGradientBrush()
            ' The selector is the constant "7", so the first case always runs. The shared colour
            ' fields become 199,112,112 on every pass and are reused for the button menus further
            ' down.
            Select Case "7"
                Case "7"
                    strColor_R = 199
                    strColor_G = 112
                    strColor_B = 112
                Case Else
            End Select

            ' The gradient runs top to bottom, from that colour at 0.0 to white at 1.0.
            linearGradientBrush.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.Color.FromRgb(strColor_R, strColor_G, strColor_B), 0.0))
            linearGradientBrush.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.Colors.White, 1.0))
            linearGradientBrush.StartPoint = New System.Windows.Point(0.5, 0)
            linearGradientBrush.EndPoint = New System.Windows.Point(0.5, 1)

            cmExpander.Background = linearGradientBrush

            exp.ContextMenu = cmExpander
            Dim gruppenFarbeTransparent As Boolean = False

            Dim bdr As New BulletDecorator
            ' Header and Tag both hold the category name. The Expanded handler reads Tag, and the
            ' second pass matches symbols against the same arrayCat entry.
            exp.Header = arrayCat(i)
            exp.Tag = arrayCat(i)
            exp.HorizontalAlignment = HorizontalAlignment.Left
            ' Every category starts collapsed, and the expand and collapse menu items change them
            ' all together.
            exp.IsExpanded = False
            StackPanelRevitFamily.Children.Add(exp)
            wrp.VerticalAlignment = VerticalAlignment.Stretch
            wrp.HorizontalAlignment = HorizontalAlignment.Stretch
            exp.Content = wrp

            AddHandler exp.Expanded, AddressOf subdynamicExpander_Expanded
            Dim arrayTitleFamily() As Object = Nothing
            Dim intArrayTitleFamily As Integer = 0
            ' This flag is declared per category. When a duplicate family is found, it is set back
            ' to False before skipping that symbol, so the next symbol starts with a clear flag.
            Dim boolArrayTitleFamily As Boolean = False

            For Each e As Autodesk.Revit.DB.FamilySymbol In colFamilien
                ' Only symbols of the current category are used. The first symbol seen for each
                ' family name gets a button, and later symbols of that family are skipped with
                ' Continue For.
                If Not e.Category Is Nothing AndAlso arrayCat(i) = e.Category.Name Then
                    If arrayTitleFamily Is Nothing Then
                        ReDim Preserve arrayTitleFamily(intArrayTitleFamily)
                        arrayTitleFamily(intArrayTitleFamily) = e.Family.Name
                        intArrayTitleFamily += 1

                    Else

                        For i3 As Integer = 0 To arrayTitleFamily.Length - 1
                            If arrayTitleFamily(i3) = e.Family.Name Then
                                boolArrayTitleFamily = True
                                Exit For
                            End If
                        Next
                        If boolArrayTitleFamily = False Then
                            ReDim Preserve arrayTitleFamily(intArrayTitleFamily)
                            arrayTitleFamily(intArrayTitleFamily) = e.Family.Name
                            intArrayTitleFamily += 1
                        Else
                            boolArrayTitleFamily = False
                            Continue For
                        End If
                    End If

                    Dim boolFamTyp As Boolean = False

                    ' When the setting is "1", a fresh collector lists every type of this family
                    ' into the shared arrayTyp, so the tooltip can name all of them. With any
                    ' other value, boolFamTyp stays False and only the chosen symbol's name is
                    ' used.
                    If strAnzeigeFamilyTooltip = "1" Then
                        ' arrayTyp is a shared field, so it is cleared for each family to keep
                        ' types from the previous family out of this list.
                        arrayTyp = Nothing
                        Dim intArrayTyp As Integer = 0
                        Dim colFamTyp As New Autodesk.Revit.DB.FilteredElementCollector(rap_Document)
                        colFamTyp.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))
                        For Each t As Autodesk.Revit.DB.FamilySymbol In colFamTyp
                            If t.Family.Name = e.Family.Name Then
                                ReDim Preserve arrayTyp(intArrayTyp)
                                arrayTyp(intArrayTyp) = t.Name
                                intArrayTyp += 1
                                boolFamTyp = True
                            Else
                                ' Symbols of other families are passed over, so this family's types
                                ' are listed even when they are not consecutive.
                                If boolFamTyp = True Then Continue For
                            End If
                        Next
                    End If


                    fam = e
                    Dim btnFamilyPreview As New Button
                    ' The button's Tag carries the family name, which subcmdPrB_Click later reads
                    ' into strRFAName.
                    btnFamilyPreview.Tag = fam.FamilyName
                    If boolFamTyp = True Then
                        For i2 As Integer = 0 To arrayTyp.Length - 1
                            ' An unset tooltip compares equal to "" under VB comparison, so the
                            ' first type name is assigned directly. Later names are appended on
                            ' new lines. For types A and B the tooltip becomes "A", newline, "B".
                            If btnFamilyPreview.ToolTip = "" Then
                                btnFamilyPreview.ToolTip = arrayTyp(i2)
                            Else
                                btnFamilyPreview.ToolTip = btnFamilyPreview.ToolTip & vbNewLine & arrayTyp(i2)
                            End If
                        Next
                    Else
                        btnFamilyPreview.ToolTip = fam.Name
                    End If

                    btnFamilyPreview.Background = Media.Brushes.Transparent
                    btnFamilyPreview.Margin = New System.Windows.Thickness(2, 2, 2, 2)
                    ' FindResource throws if "BorderlessButton" cannot be resolved from this
                    ' control upward, and that exception is not caught here.
                    btnFamilyPreview.Style = CType(Me.FindResource("BorderlessButton"), System.Windows.Style)
                    ' With ClickMode.Press, Click fires on mouse-down, so the drag in
                    ' subcmdPrB_Click starts while the button is still held.
                    btnFamilyPreview.ClickMode = ClickMode.Press


                    Try
                        Dim imgFamilyPreview As New Image
                        Dim szNewImageSize As System.Drawing.Size
                        szNewImageSize = New System.Drawing.Size(64, 64)



                        ' Revit renders a 64x64 preview. A Nothing result falls back to a 32-high
                        ' text button showing the family name.
                        Dim bm As System.Drawing.Bitmap = fam.GetPreviewImage(szNewImageSize)
                        If bm Is Nothing Then
                            btnFamilyPreview.Height = 32
                            btnFamilyPreview.Content = fam.FamilyName
                        Else
                            ' The preview is copied, saved into memory as PNG, and both GDI
                            ' bitmaps are disposed, so the WPF image holds no reference to them.
                            Dim bm3 As New System.Drawing.Bitmap(bm)
                            Dim ms As New IO.MemoryStream()
                            bm3.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                            bm3.Dispose()
                            bm.Dispose()

                            Dim b3 As New BitmapImage()
                            b3.BeginInit()
                            ' The BitmapImage reads from a new stream over a copy of the PNG
                            ' bytes, so disposing ms right after does not affect the decoded
                            ' image.
                            b3.StreamSource = New IO.MemoryStream(ms.ToArray)
                            ms.Dispose()
                            b3.EndInit()
                            imgFamilyPreview.Source = b3

                            ' "0" shows the image alone on a 64-high button. Any other value
                            ' stacks the 64x64 image above the family name.
                            If strAnzeigeFamilyTextAndImage = "0" Then
                                btnFamilyPreview.Height = 64
                                btnFamilyPreview.Content = imgFamilyPreview
                            Else
                                Dim spFamilyPreview As New StackPanel
                                Dim tblkFamilyPreview As New TextBlock

                                spFamilyPreview.Orientation = Orientation.Vertical
                                tblkFamilyPreview.Text = fam.FamilyName
                                imgFamilyPreview.Height = 64
                                imgFamilyPreview.Width = 64
                                imgFamilyPreview.HorizontalAlignment = HorizontalAlignment.Left
                                spFamilyPreview.Children.Add(imgFamilyPreview)
                                spFamilyPreview.Children.Add(tblkFamilyPreview)
                                btnFamilyPreview.Content = spFamilyPreview
                            End If

                        End If
                    Catch ex As Exception
                        ' Any failure while building the preview gives the same text-only fallback
                        ' as a missing image.
                        btnFamilyPreview.Height = 32
                        btnFamilyPreview.Content = fam.FamilyName
                    End Try

                    ' The button menu has no items here. It only gets the same gradient as the
                    ' expander menus, built from the shared colour fields set above.
                    Dim cmFamPreview As New ContextMenu
                    ContextMenuService.SetShowOnDisabled(Me, True)
                    Dim linearGradientBrush2 As New System.Windows.Media.LinearGradientBrush()
                    linearGradientBrush2.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.Color.FromRgb(strColor_R, strColor_G, strColor_B), 0.0))
                    linearGradientBrush2.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.Colors.White, 1.0))
                    linearGradientBrush2.StartPoint = New System.Windows.Point(0.5, 0)
                    linearGradientBrush2.EndPoint = New System.Windows.Point(0.5, 1)
                    cmFamPreview.Background = linearGradientBrush2

                    btnFamilyPreview.ContextMenu = cmFamPreview
                    btnFamilyPreview.AllowDrop = True

                    AddHandler btnFamilyPreview.Click, AddressOf subcmdPrB_Click
                    wrp.Children.Add(btnFamilyPreview)

                End If
            Next

        Next

    End Sub

    ''' <summary>
    ''' Removes every child of StackPanelTool whose Header equals the Header of the expander this
    ''' menu was opened on. The loop runs backwards so that RemoveAt does not shift the indices
    ''' still to be visited. The inner Try skips children that are not Expanders.
    ''' </summary>
    Private Sub subExpanderDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim mnuItem As Object = CType(sender, Windows.Controls.MenuItem)
        Dim parentContextMenu As Object = CType(mnuItem.Parent(), ContextMenu)
        Dim parentExpander As Object = CType(parentContextMenu.PlacementTarget, Expander)

        Dim expandertmp As Expander

        Try
            For i As Integer = StackPanelTool.Children.Count - 1 To 0 Step -1
                Try
                    expandertmp = StackPanelTool.Children.Item(i)
                    If expandertmp.Header = parentExpander.Header Then
                        StackPanelTool.Children.RemoveAt(i)
                    End If
                Catch
                End Try
            Next

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Scrolls the expander that raised the event into view. e.Source is used because Expanded is a
    ''' routed event.
    ''' </summary>
    Private Sub subdynamicExpander_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim cINI As New clsINI
        Dim exp As Expander = e.Source
        exp.BringIntoView()
        Dim strDateiOption As String = exp.Tag
        strDateiOption = strDateiOption & strTrennzeichen & "gruppe.ini"


    End Sub

    ''' <summary>
    ''' Collapses every expander in the panel of the tab selected in RibbonTLP, not necessarily the
    ''' panel the menu came from. An index of -1, or an error while reading it, ends the handler.
    ''' </summary>
    Private Sub subExpanderClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            If RibbonTLP.SelectedIndex = -1 Then Exit Sub
        Catch
            Exit Sub
        End Try
        Dim Expander As Expander
        Try
            Select Case RibbonTLP.SelectedIndex
                Case 0
                    ' For Each casts each child to Expander, so in tabs 0 to 7 a child of another
                    ' type throws. The outer Catch then ends the loop silently.
                    For Each Expander In StackPanelAlle.Children
                        Expander.IsExpanded = False
                    Next
                Case 1
                    For Each Expander In StackPanelAr.Children
                        Expander.IsExpanded = False
                    Next
                Case 2
                    For Each Expander In StackPanelHeizung.Children
                        Expander.IsExpanded = False
                    Next
                Case 3
                    For Each Expander In StackPanelLuft.Children
                        Expander.IsExpanded = False
                    Next
                Case 4
                    For Each Expander In StackPanelWasser.Children
                        Expander.IsExpanded = False
                    Next
                Case 5
                    For Each Expander In StackPanelGas.Children
                        Expander.IsExpanded = False
                    Next
                Case 6
                    For Each Expander In StackPanelElektro.Children
                        Expander.IsExpanded = False
                    Next
                Case 7
                    For Each Expander In StackPanelRevitFamily.Children
                        Expander.IsExpanded = False
                    Next
                Case 8
                    ' The Tool tab wraps each cast in its own Try, so a non-Expander child is
                    ' skipped and the remaining expanders still collapse.
                    Try
                        For i As Integer = 0 To StackPanelTool.Children.Count - 1
                            Try
                                Expander = StackPanelTool.Children.Item(i)
                                Expander.IsExpanded = False
                            Catch
                            End Try
                        Next
                    Catch
                    End Try

                Case Else
            End Select
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' This mirrors subExpanderClose_Click but sets IsExpanded to True, with the same tab-to-panel
    ''' mapping and the same error handling.
    ''' </summary>
    Private Sub subExpanderOpen_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            If RibbonTLP.SelectedIndex = -1 Then Exit Sub
        Catch
            Exit Sub
        End Try
        Dim Expander As Expander
        Try
            Select Case RibbonTLP.SelectedIndex
                Case 0
                    For Each Expander In StackPanelAlle.Children
                        Expander.IsExpanded = True
                    Next
                Case 1
                    For Each Expander In StackPanelAr.Children
                        Expander.IsExpanded = True
                    Next
                Case 2
                    For Each Expander In StackPanelHeizung.Children
                        Expander.IsExpanded = True
                    Next
                Case 3
                    For Each Expander In StackPanelLuft.Children
                        Expander.IsExpanded = True
                    Next
                Case 4
                    For Each Expander In StackPanelWasser.Children
                        Expander.IsExpanded = True
                    Next
                Case 5
                    For Each Expander In StackPanelGas.Children
                        Expander.IsExpanded = True
                    Next
                Case 6
                    For Each Expander In StackPanelElektro.Children
                        Expander.IsExpanded = True
                    Next
                Case 7
                    For Each Expander In StackPanelRevitFamily.Children
                        Expander.IsExpanded = True
                    Next
                Case 8
                    Try
                        For i As Integer = 0 To StackPanelTool.Children.Count - 1
                            Try
                                Expander = StackPanelTool.Children.Item(i)
                                Expander.IsExpanded = True
                            Catch
                            End Try
                        Next
                    Catch
                    End Try
                Case Else
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Sub subconGruppeOption_Click(ByVal sender As Object, ByVal e As System.EventArgs)


    End Sub

    ''' <summary>
    ''' Uses the clicked menu item's Header as strFamilyArt and its Tag as strRFAName, with command
    ''' code "Family". It then runs a WPF drag followed by a Revit drag of that name.
    ''' </summary>
    Private Sub subconAbsetzArt_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim cINI As New clsINI
        strFamilyArt = CType(sender, System.Windows.Controls.MenuItem).Header
        strDragCommands = "Family"
        strRFAName = CType(sender, System.Windows.Controls.MenuItem).Tag
        ' DragDrop.DoDragDrop blocks until the WPF drag ends, so the Revit drag with the drop
        ' handler only starts afterwards.
        DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)
        Dim ddh As LoadedFamilyDropHandler = New LoadedFamilyDropHandler()
        Autodesk.Revit.UI.UIApplication.DoDragDrop(strRFAName, ddh)

    End Sub
    ''' <summary>
    ''' Starts a family drag for the pressed preview button, using the name stored in its Tag.
    ''' </summary>
    Sub subcmdPrB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cINI As New clsINI

        strRFAName = CType(sender, Windows.Controls.Button).Tag
        ' On tab 6, when the browser INI reports "AP", the name is rewritten to a sibling file in
        ' an "AP" folder with an "_AP" suffix. With separator "\", "Lib\Lamp.rfa" becomes
        ' "Lib\AP\Lamp_AP.rfa". If that file does not exist, a message is shown and no drag
        ' starts.
        If RibbonTLP.SelectedIndex = 6 Then
            If cINI.Browser_Projekt_APUP(strBrowserLokalINIPath) = "AP" Then
                strRFAName = IO.Path.GetDirectoryName(strRFAName) & strTrennzeichen & "AP" & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(strRFAName) & "_AP" & IO.Path.GetExtension(strRFAName)
                If Not IO.File.Exists(strRFAName) Then
                    MsgBox("AP " & strDialog3)
                    Return
                End If
            End If
        End If

        ' strFamilyArt is cleared here, unlike subconAbsetzArt_Click, which fills it from a menu
        ' header before the same drag sequence.
        strFamilyArt = ""
        strDragCommands = "Family"
        DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)
        Dim ddh As LoadedFamilyDropHandler = New LoadedFamilyDropHandler()
        Autodesk.Revit.UI.UIApplication.DoDragDrop(strRFAName, ddh)
    End Sub

    ''' <summary>
    ''' Enter runs the family search and sets bolKeyReturn. The next key event of any kind only
    ''' clears the flag. Pressing Enter three times in a row searches on the first and third press.
    ''' </summary>
    Private Sub OnKeyDownHandler(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If bolKeyReturn = False Then
            If e.Key = Key.Enter Then
                subFamilySearch()
                bolKeyReturn = True
            End If
        Else
            bolKeyReturn = False
        End If

    End Sub

    ''' <summary>
    ''' Each of these three ribbon buttons starts its drag on mouse-down, with its own code in
    ''' strDragCommands ("R-EL-LD", "R-EL-LB", "R-EL-LHD"). The drag carries whatever strRFAName was
    ''' last set elsewhere.
    ''' </summary>
    Private Sub ribElektrocmdDeckenLeitung_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribElektrocmdDeckenLeitung.PreviewMouseLeftButtonDown
        strDragCommands = "R-EL-LD"
        DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)
        Dim ddh As LoadedFamilyDropHandler = New LoadedFamilyDropHandler()
        Autodesk.Revit.UI.UIApplication.DoDragDrop(strRFAName, ddh)
    End Sub
    Private Sub ribElektrocmdBodenLeitung_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribElektrocmdBodenLeitung.PreviewMouseLeftButtonDown
        strDragCommands = "R-EL-LB"
        DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)
        Dim ddh As LoadedFamilyDropHandler = New LoadedFamilyDropHandler()
        Autodesk.Revit.UI.UIApplication.DoDragDrop(strRFAName, ddh)
    End Sub
    Private Sub ribElektrocmdHohlDeLeitung_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribElektrocmdHohlDeLeitung.PreviewMouseLeftButtonDown
        strDragCommands = "R-EL-LHD"
        DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)
        Dim ddh As LoadedFamilyDropHandler = New LoadedFamilyDropHandler()
        Autodesk.Revit.UI.UIApplication.DoDragDrop(strRFAName, ddh)
    End Sub

End Class
