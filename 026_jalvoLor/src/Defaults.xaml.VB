Imports tinCommands.mdlCommands.any
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports TinINI

Partial Public Class SystemSettingsWindow
    Inherits System.Windows.Window

#Region "Event Expander öffnen"
    Private Sub subExpanderOpen_Click(sender As Object, e As RoutedEventArgs)
        Try
            If stkSystemSymbole Is Nothing Then Exit Sub
        Catch
            Exit Sub
        End Try

        ' Open all expanders.
        Try
            For Each myExpander As Expander In stkSystemSymbole.Children
                myExpander.IsExpanded = True
            Next
        Catch
        End Try
    End Sub
    Private Sub subdynamicExpander_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ini As New clsINI
        Dim newExpander As Expander = CType(e.Source, Expander)

        newExpander.BringIntoView()

        Dim strFilePath As String = CType(newExpander.Tag, String)
        strFilePath += strTrennzeichen + "gruppe.ini"
    End Sub

#End Region
#Region "Button für Drag & Drop erstellen"
    Public Sub subSymbol_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim myControl As Button
        myControl = CType(sender, Button)
        ' RFA_Name setzen...
        strRFAName = myControl.Tag
        strFamilyArt = ""
        strDragCommands = "Family"
        DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)
    End Sub
#End Region
#Region "_DragEnter"
    Private Sub gridKombi_DragEnter(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles gridSystemOffset01.DragEnter, gridSystemOffset02.DragEnter, gridSystemOffset03.DragEnter, gridSystemOffset04.DragEnter
        'Testen, ob das Objekt Textdaten enthält
        '(enthält das zu verschiebende Objekt nicht genau und ausschließlich Text, 
        'wird es im Ziel NICHT akzeptiert) 
        If e.Data.GetDataPresent(DataFormats.Text) Then
            'Wir akzeptieren den Vorgang (es ist immer noch Kopieren)
            e.Effects = DragDropEffects.Copy
        Else
            'Vorgang nicht akzeptieren bzw. nicht als solchen erkennen 
            e.Effects = DragDropEffects.None
        End If
    End Sub
#End Region
#Region "Button einfuegen"
    Private Sub grdKombi_Drop(ByVal sender As System.Object, ByVal e As System.Windows.DragEventArgs) Handles gridSystemOffset01.Drop, gridSystemOffset02.Drop, gridSystemOffset03.Drop, gridSystemOffset04.Drop
        Dim myTarget = CType(sender, Grid)
        'Das aktuelle Element ermitteln (ggf. ein Objekt aus der Visual Links
        'aufnehmen, falls der TextBlock transparente Bereiche
        'hat oder gleich null ist)

        Dim myCurrentElement As Object = CType(e.Source, UIElement)

        'ggf. die Spalte ermitteln, in welchen Bereich das Objekt verschoben wird
        Try
            If TypeOf CType(e.Source, UIElement) Is System.Windows.Controls.Image Then
                myCurrentElement = myCurrentElement.Parent
            End If
        Catch ex As Exception
        End Try

        If myTarget.Name.IndexOf("Offset01") <> -1 Then
            If txtSystemOffset01.Text = "" Then
                txtSystemOffset01.Background = CType(New System.Windows.Media.BrushConverter().ConvertFromString("#FFF9F9B3"), System.Windows.Media.Brush)
            End If
            If txtSystemYRaster01.Text = "" Then
                txtSystemYRaster01.Background = CType(New System.Windows.Media.BrushConverter().ConvertFromString("#FFF9F9B3"), System.Windows.Media.Brush)
            End If
        End If
        If myTarget.Name.IndexOf("Offset02") <> -1 Then
            If txtSystemOffset02.Text = "" Then
                txtSystemOffset02.Background = CType(New System.Windows.Media.BrushConverter().ConvertFromString("#FFF9F9B3"), System.Windows.Media.Brush)
            End If
            If txtSystemYRaster02.Text = "" Then
                txtSystemYRaster02.Background = CType(New System.Windows.Media.BrushConverter().ConvertFromString("#FFF9F9B3"), System.Windows.Media.Brush)
            End If
        End If
        If myTarget.Name.IndexOf("Offset03") <> -1 Then
            If txtSystemOffset03.Text = "" Then
                txtSystemOffset03.Background = CType(New System.Windows.Media.BrushConverter().ConvertFromString("#FFF9F9B3"), System.Windows.Media.Brush)
            End If
            If txtSystemYRaster03.Text = "" Then
                txtSystemYRaster03.Background = CType(New System.Windows.Media.BrushConverter().ConvertFromString("#FFF9F9B3"), System.Windows.Media.Brush)
            End If
        End If
        If myTarget.Name.IndexOf("Offset04") <> -1 Then
            If txtSystemOffset04.Text = "" Then
                txtSystemOffset04.Background = CType(New System.Windows.Media.BrushConverter().ConvertFromString("#FFF9F9B3"), System.Windows.Media.Brush)
            End If
            If txtSystemYRaster04.Text = "" Then
                txtSystemYRaster04.Background = CType(New System.Windows.Media.BrushConverter().ConvertFromString("#FFF9F9B3"), System.Windows.Media.Brush)
            End If
        End If


        ' Get the Grid Location where the Mouse Pointer is
        Dim intColumn As Integer = Grid.GetColumn(CType(myCurrentElement, UIElement))
        Dim intRow As Integer = Grid.GetRow(CType(myCurrentElement, UIElement))
        ' Remove the Button where the Mouse Pointer is
        Try

            For intCount = 0 To myTarget.Children.Count - 1
                If TypeOf myTarget.Children(intCount) Is Button Then
                    If Grid.GetColumn(myTarget.Children(intCount)) = intColumn Then
                        If Grid.GetRow(myTarget.Children(intCount)) = intRow Then
                            myTarget.Children.RemoveAt(intCount)
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Add the PRB-Button where the Mouse Pointer is
        funButtonEinfuegen(New IO.FileInfo(e.Data.GetData(DataFormats.Text)), intRow, intColumn, myTarget)
    End Sub
    Function funButtonEinfuegen(ByVal filePRB As System.IO.FileInfo, ByVal intRow As Integer, ByVal intColumn As Integer, ByVal gridSystemOffset As Grid) As Boolean
        Dim drop As Button = New Button()
        Dim imagePathStr As String
        Dim filePathStr As String
        Dim ini As New clsINI
        Dim xml As New clsXML
        Dim MagicWallStrTrennzeichen As String = ".prb"
        drop.Tag = filePRB.FullName
        'Der ToolTipp vom Button wird aus dem RFA-Namen zusammengebaut
        Try
            Dim xmlPath As String = System.IO.Path.GetDirectoryName(filePRB.FullName) + strTrennzeichen _
                                    + System.IO.Path.GetFileNameWithoutExtension(filePRB.Name) + ".xml"
            drop.ToolTip = System.IO.Path.GetFileNameWithoutExtension(filePRB.Name)
            If System.IO.File.Exists(xmlPath) = True Then
                Dim blnMasterFound As Boolean = False
                strRFANameTrans = ""
                If xml.funXMLWertLesen(xmlPath, "Family", "Name").Trim <> "" Then
                    Select Case strSprache
                        Case "deutsch" : strRFANameTrans = xml.funXMLWertLesen(xmlPath, "Family", "Name").Trim
                        Case "francaise" : strRFANameTrans = xml.funXMLWertLesen(xmlPath, "Family", "Name1").Trim
                        Case "italiano" : strRFANameTrans = xml.funXMLWertLesen(xmlPath, "Family", "Name2").Trim
                        Case "english" : strRFANameTrans = xml.funXMLWertLesen(xmlPath, "Family", "Name3").Trim
                    End Select
                End If
                Dim xmlTootTip As Xml.XmlDocument = New Xml.XmlDocument
                xmlTootTip.Load(xmlPath)
                Dim xmlRootTootTip As Xml.XmlElement = xmlTootTip.DocumentElement
                Dim xmlNodelistTootTip As Xml.XmlNodeList = xmlRootTootTip.SelectNodes("Typ")
                For z As Integer = 0 To xmlNodelistTootTip.Count - 1
                    If strRFANameTrans = "" Then
                        drop.ToolTip = drop.ToolTip & vbNewLine & xmlNodelistTootTip(z).ChildNodes(0).InnerText
                    Else
                        Select Case strSprache
                            Case "deutsch"
                                Try
                                    If xmlNodelistTootTip(z)("Name").InnerText <> "" Then
                                        drop.ToolTip = drop.ToolTip & vbNewLine & xmlNodelistTootTip(z)("Name").InnerText
                                    End If
                                Catch
                                End Try
                            Case "francaise"
                                Try
                                    If xmlNodelistTootTip(z)("Name1").InnerText <> "" Then
                                        drop.ToolTip = drop.ToolTip & vbNewLine & xmlNodelistTootTip(z)("Name1").InnerText
                                    End If
                                Catch
                                End Try
                            Case "italiano"
                                Try
                                    If xmlNodelistTootTip(z)("Name2").InnerText <> "" Then
                                        drop.ToolTip = drop.ToolTip & vbNewLine & xmlNodelistTootTip(z)("Name2").InnerText
                                    End If
                                Catch
                                End Try
                            Case "english"
                                Try
                                    If xmlNodelistTootTip(z)("Name3").InnerText <> "" Then
                                        drop.ToolTip = drop.ToolTip & vbNewLine & xmlNodelistTootTip(z)("Name3").InnerText
                                    End If
                                Catch
                                End Try
                        End Select
                    End If
                Next
            End If
        Catch
        End Try

        drop.Height = strButtonSize
        drop.Background = Brushes.Transparent
        drop.Margin = New Thickness(2, 2, 2, 2)
        drop.Style = FindResource("BorderlessButton")
        drop.ClickMode = System.Windows.Controls.ClickMode.Press
        filePathStr = System.IO.Path.GetDirectoryName(filePRB.FullName) + strTrennzeichen + _
                     System.IO.Path.GetFileNameWithoutExtension(filePRB.Name) + MagicWallStrTrennzeichen
        imagePathStr = System.IO.Path.GetDirectoryName(filePRB.FullName) + strTrennzeichen + _
                       System.IO.Path.GetFileNameWithoutExtension(filePRB.Name) + ".png"
        If System.IO.File.Exists(imagePathStr) = True Then
            Dim iEntry As System.Windows.Controls.Image = New System.Windows.Controls.Image
            drop.Width = strButtonSize
            Dim image As System.Windows.Media.Imaging.BitmapImage = New System.Windows.Media.Imaging.BitmapImage
            image.BeginInit()
            image.UriSource = New System.Uri(imagePathStr)
            image.EndInit()
            iEntry.Source = image
            drop.Content = iEntry
        Else
            Dim prbStorage As OpenRevitOleStorage.StructuredStorage.Storage = Nothing
            Try
                prbStorage = New OpenRevitOleStorage.StructuredStorage.Storage(filePathStr)
                If prbStorage.IsInitialized = True Then
                    Try
                        Dim iEntry As System.Windows.Controls.Image = New System.Windows.Controls.Image
                        drop.Width = strButtonSize
                        Dim BM As System.Drawing.Bitmap = CType(prbStorage.ThumbnailImage.GetPreviewAsImage(), System.Drawing.Bitmap)
                        Dim bBM As New System.Drawing.Bitmap(BM)
                        Dim imageStream As New IO.MemoryStream()
                        bBM.Save(imageStream, System.Drawing.Imaging.ImageFormat.Png)
                        Dim image As System.Windows.Media.Imaging.BitmapImage = New System.Windows.Media.Imaging.BitmapImage
                        image.BeginInit()
                        image.StreamSource = New IO.MemoryStream(imageStream.ToArray)
                        image.EndInit()
                        iEntry.Source = image
                        drop.Content = iEntry
                    Catch
                        drop.Height = strButtonSize
                        drop.Content = System.IO.Path.GetFileNameWithoutExtension(filePRB.Name)
                    End Try
                Else
                    drop.Height = strButtonSize
                    drop.Content = System.IO.Path.GetFileNameWithoutExtension(filePRB.Name)
                End If
            Catch
                drop.Height = strButtonSize
                drop.Content = System.IO.Path.GetFileNameWithoutExtension(filePRB.Name)
            End Try
        End If
        gridSystemOffset.Children.Add(drop)

        Grid.SetRow(drop, intRow)
        Grid.SetColumn(drop, intColumn)
        Return True
    End Function
#End Region
#Region ""
    Private Sub cboSystemOffset01B_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboSystemOffset01B.SelectionChanged
        If cboSystemOffset01H.SelectedIndex = -1 Then Exit Sub
        If cboSystemOffset01B.SelectedIndex = -1 Then Exit Sub

        Try
            gridSystemOffset01.ColumnDefinitions.Clear()
            gridSystemOffset01.RowDefinitions.Clear()
            gridSystemOffset01.Children.Clear()
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
        gridSystemOffset01.ShowGridLines = False
        gridSystemOffset01.AllowDrop = True
        For i As Integer = 0 To cboSystemOffset01H.SelectedIndex
            Dim rowDef As RowDefinition = New RowDefinition()
            rowDef.Height = New GridLength(64)
            gridSystemOffset01.RowDefinitions.Add(rowDef)
        Next
        For j As Integer = 0 To cboSystemOffset01B.SelectedIndex
            Dim colDef As ColumnDefinition = New ColumnDefinition()
            colDef.Width = New GridLength(64)
            gridSystemOffset01.ColumnDefinitions.Add(colDef)
        Next
        For i As Integer = 0 To cboSystemOffset01H.SelectedIndex
            For j As Integer = 0 To cboSystemOffset01B.SelectedIndex
                Dim myBorder As Border = New Border()
                myBorder.BorderThickness = New Thickness(10)
                myBorder.Background = New SolidColorBrush(Color.FromRgb(255, 255, 255))
                myBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(199, 112, 112))
                myBorder.Tag = j * gridSystemOffset01.ColumnDefinitions.Count + i * gridSystemOffset01.RowDefinitions.Count
                gridSystemOffset01.Children.Add(myBorder)
                Grid.SetRow(myBorder, i)
                Grid.SetColumn(myBorder, j)
            Next
        Next
    End Sub
    Private Sub cboSystemOffset01H_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboSystemOffset01H.SelectionChanged
        If cboSystemOffset01H.SelectedIndex = -1 Then Exit Sub
        If cboSystemOffset01B.SelectedIndex = -1 Then Exit Sub

        Try
            gridSystemOffset01.ColumnDefinitions.Clear()
            gridSystemOffset01.RowDefinitions.Clear()
            gridSystemOffset01.Children.Clear()
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
        gridSystemOffset01.ShowGridLines = False
        gridSystemOffset01.AllowDrop = True
        For i As Integer = 0 To cboSystemOffset01H.SelectedIndex
            Dim rowDef As RowDefinition = New RowDefinition()
            rowDef.Height = New GridLength(64)
            gridSystemOffset01.RowDefinitions.Add(rowDef)
        Next
        For j As Integer = 0 To cboSystemOffset01B.SelectedIndex
            Dim colDef As ColumnDefinition = New ColumnDefinition()
            colDef.Width = New GridLength(64)
            gridSystemOffset01.ColumnDefinitions.Add(colDef)
        Next
        For i As Integer = 0 To cboSystemOffset01H.SelectedIndex
            For j As Integer = 0 To cboSystemOffset01B.SelectedIndex
                Dim myBorder As Border = New Border()
                myBorder.BorderThickness = New Thickness(10)
                myBorder.Background = New SolidColorBrush(Color.FromRgb(255, 255, 255))
                myBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(199, 112, 112))
                myBorder.Tag = j * gridSystemOffset01.ColumnDefinitions.Count + i * gridSystemOffset01.RowDefinitions.Count
                gridSystemOffset01.Children.Add(myBorder)
                Grid.SetRow(myBorder, i)
                Grid.SetColumn(myBorder, j)
            Next
        Next
    End Sub
    Private Sub cboSystemOffset02B_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboSystemOffset02B.SelectionChanged
        If cboSystemOffset02H.SelectedIndex = -1 Then Exit Sub
        If cboSystemOffset02B.SelectedIndex = -1 Then Exit Sub
        Try
            gridSystemOffset02.ColumnDefinitions.Clear()
            gridSystemOffset02.RowDefinitions.Clear()
            gridSystemOffset02.Children.Clear()
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
        gridSystemOffset02.ShowGridLines = False
        gridSystemOffset02.AllowDrop = True
        For i As Integer = 0 To cboSystemOffset02H.SelectedIndex
            Dim rowDef As RowDefinition = New RowDefinition()
            rowDef.Height = New GridLength(64)
            gridSystemOffset02.RowDefinitions.Add(rowDef)
        Next
        For j As Integer = 0 To cboSystemOffset02B.SelectedIndex
            Dim colDef As ColumnDefinition = New ColumnDefinition()
            colDef.Width = New GridLength(64)
            gridSystemOffset02.ColumnDefinitions.Add(colDef)
        Next
        For i As Integer = 0 To cboSystemOffset02H.SelectedIndex
            For j As Integer = 0 To cboSystemOffset02B.SelectedIndex
                Dim myBorder As Border = New Border()
                myBorder.BorderThickness = New Thickness(10)
                myBorder.Background = New SolidColorBrush(Color.FromRgb(255, 255, 255))
                myBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(199, 112, 112))
                myBorder.Tag = j * gridSystemOffset02.ColumnDefinitions.Count + i * gridSystemOffset02.RowDefinitions.Count
                gridSystemOffset02.Children.Add(myBorder)
                Grid.SetRow(myBorder, i)
                Grid.SetColumn(myBorder, j)
            Next
        Next
    End Sub
    Private Sub cboSystemOffset02H_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboSystemOffset02H.SelectionChanged
        If cboSystemOffset02H.SelectedIndex = -1 Then Exit Sub
        If cboSystemOffset02B.SelectedIndex = -1 Then Exit Sub
        Try
            gridSystemOffset02.ColumnDefinitions.Clear()
            gridSystemOffset02.RowDefinitions.Clear()
            gridSystemOffset02.Children.Clear()
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
        gridSystemOffset02.ShowGridLines = False
        gridSystemOffset02.AllowDrop = True
        For i As Integer = 0 To cboSystemOffset02H.SelectedIndex
            Dim rowDef As RowDefinition = New RowDefinition()
            rowDef.Height = New GridLength(64)
            gridSystemOffset02.RowDefinitions.Add(rowDef)
        Next
        For j As Integer = 0 To cboSystemOffset02B.SelectedIndex
            Dim colDef As ColumnDefinition = New ColumnDefinition()
            colDef.Width = New GridLength(64)
            gridSystemOffset02.ColumnDefinitions.Add(colDef)
        Next
        For i As Integer = 0 To cboSystemOffset02H.SelectedIndex
            For j As Integer = 0 To cboSystemOffset02B.SelectedIndex
                Dim myBorder As Border = New Border()
                myBorder.BorderThickness = New Thickness(10)
                myBorder.Background = New SolidColorBrush(Color.FromRgb(255, 255, 255))
                myBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(199, 112, 112))
                myBorder.Tag = j * gridSystemOffset02.ColumnDefinitions.Count + i * gridSystemOffset02.RowDefinitions.Count
                gridSystemOffset02.Children.Add(myBorder)
                Grid.SetRow(myBorder, i)
                Grid.SetColumn(myBorder, j)
            Next
        Next
    End Sub
#End Region
End Class
