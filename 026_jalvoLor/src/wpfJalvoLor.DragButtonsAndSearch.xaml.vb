' Starts drag-and-drop of families from ribbon buttons into Revit, fills the tool panel with
' search results, and saves the AP/UP choice in the local INI. Each drag handler first writes a
' short code such as "R-EL-LHB" into the shared strDragCommands. It then runs a WPF drag of
' strRFAName and hands the same name to Revit's UIApplication.DoDragDrop with a new
' LoadedFamilyDropHandler. The W- and S- handlers also split their button's tooltip into lines in
' the shared arrayTyp before dragging. subFamilySearch adds one expander per search to
' StackPanelTool, with a button for each matching .prb file, and colours its menus from the shared
' strColor_R/G/B values.
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports Autodesk.Revit.UI
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class wpfJalvoLor
  Inherits UserControl

  ''' <summary>
  ''' The code is set before dragging because both drag calls get only strRFAName, so
  ''' strDragCommands is the only value that tells these buttons apart. WPF's DragDrop.DoDragDrop
  ''' blocks until the mouse is released, so Revit's own drag starts only after it returns. The
  ''' handlers below repeat this pattern with other codes.
  ''' </summary>
  Private Sub ribElektrocmdHohlBoLeitung_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribElektrocmdHohlBoLeitung.PreviewMouseLeftButtonDown
    strDragCommands = "R-EL-LHB"
    DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

    Dim loader = New LoadedFamilyDropHandler()
    ' Revit calls the handler's drop method when the data is dropped into a Revit view. A fresh
    ' handler is made for each drag.
    UIApplication.DoDragDrop(strRFAName, loader)
  End Sub

  Private Sub ribElektrocmdErdungLeitung_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribElektrocmdErdungLeitung.PreviewMouseLeftButtonDown
    strDragCommands = "R-EL-ER"
    DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

    Dim loader = New LoadedFamilyDropHandler()
    UIApplication.DoDragDrop(strRFAName, loader)
  End Sub

  Private Sub ribElektrocmdWandLeitung_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribElektrocmdWandLeitung.PreviewMouseLeftButtonDown
    strDragCommands = "R-EL-LW"
    DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

    Dim loader = New LoadedFamilyDropHandler()
    UIApplication.DoDragDrop(strRFAName, loader)
  End Sub

  Private Sub ribElektrocmdTrasse_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribElektrocmdTrasse.PreviewMouseLeftButtonDown
    strDragCommands = "R-EL-TRASSE"
    DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

    Dim loader = New LoadedFamilyDropHandler()
    UIApplication.DoDragDrop(strRFAName, loader)
  End Sub

  Private Sub ribElektrocmdKabel_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribElektrocmdKabel.PreviewMouseLeftButtonDown

    strDragCommands = "R-EL-Kabel"
    DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

    Dim loader = New LoadedFamilyDropHandler()
    UIApplication.DoDragDrop(strRFAName, loader)
  End Sub

  Private Sub ribHeizungcmdRohr_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribHeizungcmdRohr.PreviewMouseLeftButtonDown
    strDragCommands = "R-HZ-R"
    DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

    Dim loader = New LoadedFamilyDropHandler()
    UIApplication.DoDragDrop(strRFAName, loader)
  End Sub

  Private Sub ribWassercmdRohr_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribWassercmdRohr.PreviewMouseLeftButtonDown
    strDragCommands = "R-SA-R"
    DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

    Dim loader = New LoadedFamilyDropHandler()
    UIApplication.DoDragDrop(strRFAName, loader)
  End Sub

  Private Sub ribLuftcmdKanal_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribLuftcmdKanal.PreviewMouseLeftButtonDown
    strDragCommands = "R-LU-K"
    DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

    Dim loader = New LoadedFamilyDropHandler()
    UIApplication.DoDragDrop(strRFAName, loader)
  End Sub
  ''' <summary>
  ''' From here on the handlers wrap both drags in Try, so any exception becomes a message box and
  ''' does not escape the mouse handler. The R- handlers above have no such guard.
  ''' </summary>
  Private Sub ribAlleBauteilliste_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribAlleBauteilliste.PreviewMouseLeftButtonDown
    strDragCommands = "B-ALLE"

    Try

      DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

      Dim loader = New LoadedFamilyDropHandler()
      UIApplication.DoDragDrop(strRFAName, loader)
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub
  Private Sub ribArBauteilliste_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribArBauteilliste.PreviewMouseLeftButtonDown
    strDragCommands = "B-Ar"

    Try

      DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

      Dim loader = New LoadedFamilyDropHandler()
      UIApplication.DoDragDrop(strRFAName, loader)
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub
  Private Sub ribArWall_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribArWall.PreviewMouseLeftButtonDown
    strDragCommands = "W-Ar"

    Try
      ' ToolTip is an Object, so Replace is late-bound, and a button without a tooltip throws here
      ' and lands in the Catch. CR is removed first so both CR-LF and LF line ends split the same
      ' way: "Typ A" CR LF "Typ B" gives {"Typ A", "Typ B"}.
      Dim sToolTip As String = ribArWall.ToolTip.Replace(vbCr, "")

      ' arrayTyp is shared state, so it holds this button's tooltip lines while the drag runs.
      arrayTyp = sToolTip.Split(Chr(10))
      If arrayTyp Is Nothing Then
        Exit Sub
      End If
      DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

      Dim loader = New LoadedFamilyDropHandler()
      UIApplication.DoDragDrop(strRFAName, loader)
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub
  Private Sub ribElektrocmdBauteilliste_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribElektroBauteilliste.PreviewMouseLeftButtonDown
    strDragCommands = "B-EL"

    Try

      DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

      Dim loader = New LoadedFamilyDropHandler()
      UIApplication.DoDragDrop(strRFAName, loader)
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub
  Private Sub ribGasBauteilliste_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribGasBauteilliste.PreviewMouseLeftButtonDown
    strDragCommands = "B-Gas"

    Try

      DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

      Dim loader = New LoadedFamilyDropHandler()
      UIApplication.DoDragDrop(strRFAName, loader)
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub
  Private Sub ribSaBauteilliste_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribSaBauteilliste.PreviewMouseLeftButtonDown
    strDragCommands = "B-Sa"

    Try

      DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

      Dim loader = New LoadedFamilyDropHandler()
      UIApplication.DoDragDrop(strRFAName, loader)
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub
  Private Sub ribLuBauteilliste_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribLuBauteilliste.PreviewMouseLeftButtonDown
    strDragCommands = "B-Lu"

    Try

      DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

      Dim loader = New LoadedFamilyDropHandler()
      UIApplication.DoDragDrop(strRFAName, loader)
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub
  Private Sub ribHzBauteilliste_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribHzBauteilliste.PreviewMouseLeftButtonDown
    strDragCommands = "B-Hz"

    Try

      DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

      Dim loader = New LoadedFamilyDropHandler()
      UIApplication.DoDragDrop(strRFAName, loader)
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub
  Private Sub ribHzSystem_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribHzSystem.PreviewMouseLeftButtonDown
    strDragCommands = "S-Hz"

    Try
      ' Same tooltip-to-arrayTyp split as the wall handler, so arrayTyp holds this button's lines
      ' when the drag starts.
      Dim sToolTip As String = ribHzSystem.ToolTip.Replace(vbCr, "")

      arrayTyp = sToolTip.Split(Chr(10))
      If arrayTyp Is Nothing Then
        Exit Sub
      End If
      DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

      Dim loader = New LoadedFamilyDropHandler()
      UIApplication.DoDragDrop(strRFAName, loader)
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub
  Private Sub ribLuSystem_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribLuSystem.PreviewMouseLeftButtonDown
    strDragCommands = "S-Lu"
    Try

      ' Same tooltip split, into the shared arrayTyp.
      Dim sToolTip As String = ribLuSystem.ToolTip.Replace(vbCr, "")

      arrayTyp = sToolTip.Split(Chr(10))
      If arrayTyp Is Nothing Then
        Exit Sub
      End If
      DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

      Dim loader = New LoadedFamilyDropHandler()
      UIApplication.DoDragDrop(strRFAName, loader)
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub
  Private Sub ribSaSystem_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ribSaSystem.PreviewMouseLeftButtonDown
    strDragCommands = "S-Sa"

    Try

      ' Same tooltip split, into the shared arrayTyp.
      Dim sToolTip As String = ribSaSystem.ToolTip.Replace(vbCr, "")

      arrayTyp = sToolTip.Split(Chr(10))
      If arrayTyp Is Nothing Then
        Exit Sub
      End If
      DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)

      Dim loader = New LoadedFamilyDropHandler()
      UIApplication.DoDragDrop(strRFAName, loader)
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Builds one expander for the current search text and appends it to StackPanelTool, so repeated
  ''' searches stack below each other. Its context menu has three items wired to the open, close and
  ''' delete handlers, each tagged and given a 16x16 icon. The folder search then fills the
  ''' expander's WrapPanel with one button per matching file.
  ''' </summary>
  Public Sub subFamilySearch()
    Dim Clsini As New clsINI
    Dim exp As New Expander()
    Dim wp As New WrapPanel
    Dim cm As New ContextMenu
    Dim mi As New MenuItem

    Dim MenuItemImageOpen As ImageSource
    Dim MenuItemImageClose As ImageSource
    Dim MenuItemImageDelete As ImageSource
    Dim menuIcon As Image
    Dim mi1 As New MenuItem
    Dim mi2 As New MenuItem
    Dim menuIcon1 As New Image
    Dim menuIcon2 As New Image

    mi.Header = strToolTip2
    AddHandler mi.Click, AddressOf subExpanderOpen_Click
    cm.Items.Add(mi)

    ' The pack path resolves to a resource of the jalvoLor assembly, so the image must be compiled
    ' into it.
    MenuItemImageOpen = New BitmapImage(New Uri("/jalvoLor;component/Images/ExpandOpen.png", UriKind.RelativeOrAbsolute))
    menuIcon = New Image
    menuIcon.Stretch = Media.Stretch.Uniform
    menuIcon.Source = MenuItemImageOpen
    menuIcon.Width = 16
    menuIcon.Height = 16
    mi.Tag = "ExpandOpen"
    mi.Icon = menuIcon

    mi1.Header = strToolTip1
    AddHandler mi1.Click, AddressOf subExpanderClose_Click
    cm.Items.Add(mi1)

    MenuItemImageClose = New BitmapImage(New Uri("/jalvoLor;component/Images/ExpandClose.png", UriKind.RelativeOrAbsolute))

    menuIcon1.Stretch = Media.Stretch.Uniform
    menuIcon1.Source = MenuItemImageClose
    menuIcon1.Width = 16
    menuIcon1.Height = 16
    mi1.Tag = "ExpandClose"
    mi1.Icon = menuIcon1

    mi2.Header = "Such Ergebnis löschen"
    AddHandler mi2.Click, AddressOf subExpanderDelete_Click
    cm.Items.Add(mi2)

    MenuItemImageDelete = New BitmapImage(New Uri("/jalvoLor;component/Images/64-delete.png", UriKind.RelativeOrAbsolute))

    menuIcon2.Stretch = Media.Stretch.Uniform
    menuIcon2.Source = MenuItemImageDelete
    menuIcon2.Width = 16
    menuIcon2.Height = 16
    mi2.Tag = "Delete"
    mi2.Icon = menuIcon2


    ' Lets context menus open even while this control is disabled.
    ContextMenuService.SetShowOnDisabled(Me, True)
    Dim my_GradientBrush As New LinearGradientBrush

    ' Fixed at "7", so only that case runs and sets the menu colour to RGB 199,112,112. The other
    ' cases are empty and would leave strColor_R/G/B at whatever they already held.
    Dim strICADInteriorTheme As String = "7"

    Select Case strICADInteriorTheme
      Case "1"
      Case "2"
      Case "3"
      Case "4"
      Case "5"
      Case "6"
      Case "7"

        strColor_R = 199
        strColor_G = 112
        strColor_B = 112

      Case "8"
    End Select
    ' Vertical gradient: the theme colour at the top edge (offset 0, point 0.5,0) fades to white
    ' at the bottom (0.5,1).
    my_GradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(strColor_R, strColor_G, strColor_B), 0))
    my_GradientBrush.GradientStops.Add(New GradientStop(Colors.White, 1))
    my_GradientBrush.StartPoint = New Point(0.5, 0)
    my_GradientBrush.EndPoint = New Point(0.5, 1)
    cm.Background = my_GradientBrush

    exp.ContextMenu = cm
    ' The search text serves as both header and Tag, so the expander stays identified by its
    ' query.
    exp.Header = txtToolsuchen.Text
    exp.Tag = txtToolsuchen.Text
    exp.HorizontalAlignment = HorizontalAlignment.Left
    ' IsExpanded is set before the Expanded handler is attached below, so the initial expansion
    ' does not reach subdynamicExpander_Expanded.
    exp.IsExpanded = True
    wp.VerticalAlignment = VerticalAlignment.Stretch
    wp.HorizontalAlignment = HorizontalAlignment.Stretch
    exp.Content = wp
    StackPanelTool.Children.Add(exp)
    AddHandler exp.Expanded, AddressOf subdynamicExpander_Expanded


    ' Any failure in the search is shown as a message, for example a missing family folder. Buttons already
    ' added stay, and the rest are skipped.
    Try
      ' Searches all subfolders of the family folder read from the global INI for .prb files whose
      ' name contains the search text. For "Tür" the pattern is "*Tür*.prb". An empty text gives
      ' "**.prb", which matches every .prb file.
      Dim dirs As String() = Directory.GetFiles(Clsini.Browser_ProgrammPath_Family(strBrowserGlobalINIPath), "*" & txtToolsuchen.Text & "*.prb", SearchOption.AllDirectories)


      Dim fi As FileInfo

      For i As Integer = 0 To dirs.Length - 1
        fi = New FileInfo(dirs(i))

        Dim cmdPrb As New Button

        ' The full path in Tag is what the shared subcmdPrB_Click handler has to work from, while
        ' the tooltip shows only the bare name.
        cmdPrb.Tag = fi.FullName
        cmdPrb.ToolTip = System.IO.Path.GetFileNameWithoutExtension(fi.Name)

        cmdPrb.Height = strButtonSize


        cmdPrb.Background = System.Windows.Media.Brushes.Transparent
        cmdPrb.Margin = New System.Windows.Thickness(2, 2, 2, 2)
        cmdPrb.Style = Me.FindResource("BorderlessButton")
        ' Press makes Click fire on mouse down rather than on release.
        cmdPrb.ClickMode = ClickMode.Press

        Dim strThumbfilename As String
        Dim Thumbfilename As String
        ' Both names are built as folder + strTrennzeichen + base name. If strTrennzeichen is a
        ' backslash, C:\Fam\Door.prb gives back C:\Fam\Door.prb and C:\Fam\Door.png.
        Thumbfilename = Path.GetDirectoryName(fi.FullName) & strTrennzeichen & System.IO.Path.GetFileNameWithoutExtension(fi.Name) & ".prb"
        strThumbfilename = Path.GetDirectoryName(fi.FullName) & strTrennzeichen & System.IO.Path.GetFileNameWithoutExtension(fi.Name) & ".png"
        ' Thumbnail choice: a sibling PNG wins and gives a square strButtonSize button. Otherwise
        ' the preview is read from the .prb file itself. If that fails, the button shows the file
        ' name as text at height 32.
        If System.IO.File.Exists(strThumbfilename) Then
          Dim imgThumb As New Image

          cmdPrb.Width = strButtonSize
          Dim imageTemp As New System.Windows.Media.Imaging.BitmapImage()
          imageTemp.BeginInit()
          imageTemp.UriSource = New System.Uri(strThumbfilename)
          imageTemp.EndInit()
          imgThumb.Source = imageTemp
          cmdPrb.Content = imgThumb


        Else
          ' Opens the .prb as structured storage. IsInitialized False means it could not be read
          ' that way, so the text fallback is used.
          Dim objStorage = New OpenRevitOleStorage.StructuredStorage.Storage(Thumbfilename)

          If Not objStorage.IsInitialized Then
            cmdPrb.Height = 32

            cmdPrb.Content = System.IO.Path.GetFileNameWithoutExtension(fi.Name)
          Else
            Try


              Dim bmpThumb As System.Drawing.Bitmap

              Dim imgThumb As New Image

              ' Preview buttons are 64 wide, unlike the square PNG buttons.
              cmdPrb.Width = 32 * 2

              bmpThumb = objStorage.ThumbnailImage.GetPreviewAsImage()


              ' The GDI bitmap is copied and saved as PNG into memory so WPF can decode it.
              ' ToArray gives a second stream that the BitmapImage keeps, so ms, bmp and bmpThumb
              ' can be disposed right after.
              Dim bmp = New System.Drawing.Bitmap(bmpThumb)


              Dim ms = New System.IO.MemoryStream
              bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
              Dim bImage As New BitmapImage
              bImage.BeginInit()
              bImage.StreamSource = New System.IO.MemoryStream(ms.ToArray)
              bImage.EndInit()
              ms.Dispose()
              bmp.Dispose()
              bmpThumb.Dispose()

              imgThumb.Source = bImage
              cmdPrb.Content = imgThumb

            Catch
              ' Any failure while reading or converting the preview falls back to the text button
              ' for this file only, and the loop goes on.
              cmdPrb.Height = 32

              cmdPrb.Content = System.IO.Path.GetFileNameWithoutExtension(fi.Name)
            End Try
          End If
          ' The storage is disposed only if its type implements IDisposable. This runs after
          ' either branch.
          Dim objStorageDisposable = TryCast(CObj(objStorage), IDisposable)
          If objStorageDisposable IsNot Nothing Then objStorageDisposable.Dispose()
        End If

        ' Each button gets its own context menu with the same gradient as the expander's menu, but
        ' no items are added to it here. The disabled-show setting is simply reapplied on each
        ' pass.
        Dim strCMStyle As New ContextMenu
        ContextMenuService.SetShowOnDisabled(Me, True)
        Dim cmGradientBrush As New LinearGradientBrush

        cmGradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(strColor_R, strColor_G, strColor_B), 0))
        cmGradientBrush.GradientStops.Add(New GradientStop(Colors.White, 1))
        cmGradientBrush.StartPoint = New Point(0.5, 0)
        cmGradientBrush.EndPoint = New Point(0.5, 1)
        strCMStyle.Background = cmGradientBrush

        cmdPrb.ContextMenu = strCMStyle
        ' Buttons accept drops, and clicks go to one handler shared by all result buttons.
        cmdPrb.AllowDrop = True
        AddHandler cmdPrb.Click, AddressOf subcmdPrB_Click

        wp.Children.Add(cmdPrb)

      Next
    Catch ex As System.Exception
      MsgBox(ex.Message)
    End Try
  End Sub
  Private Sub ribRevitFamilyAktuell_Click(sender As Object, e As RoutedEventArgs) Handles ribRevitFamilyAktuell.Click
    ' Only delegates to subRevitFamilyExpanderLoad.
    subRevitFamilyExpanderLoad()
  End Sub

  ''' <summary>
  ''' Saves the AP/UP choice to the local INI and swaps the icon and tooltip to match.
  ''' </summary>
  Private Sub ribElektrocmdAPUP_Click(sender As Object, e As RoutedEventArgs) Handles ribElektrocmdAPUP.Click
    Dim Clsini As New clsINI
    Dim bitmap As ImageSource

    ' IsChecked is nullable, so only True picks AP. False or Nothing both fall through to UP.
    If ribElektrocmdAPUP.IsChecked = True Then
      Clsini.Browser_Projekt_APUP(strBrowserLokalINIPath) = "AP"
      bitmap = New BitmapImage(New Uri("/JalvoLor;component/Images/16-Symbol-AP.png", UriKind.RelativeOrAbsolute))
      ribElektrocmdAPUP.SmallImageSource = bitmap
      ribElektrocmdAPUP.ToolTip = strToolTip4
    Else
      Clsini.Browser_Projekt_APUP(strBrowserLokalINIPath) = "UP"
      bitmap = New BitmapImage(New Uri("/JalvoLor;component/Images/16-Symbol-UP.png", UriKind.RelativeOrAbsolute))
      ribElektrocmdAPUP.SmallImageSource = bitmap
      ribElektrocmdAPUP.ToolTip = strToolTip11
    End If
  End Sub


End Class
