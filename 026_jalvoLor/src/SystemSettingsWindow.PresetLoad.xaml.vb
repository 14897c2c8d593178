' Loads a saved system preset chosen in cboSystemSearch into the settings window, and offers
' deleting a preset file and saving the current state under the name in txtSystemSave. A selection
' resolves to one XML file: a named preset in dirSGSystemConfig, or, for _LastConfig and
' _LastChoose, a file in strBrowserLocalPath tied to the current system folder. From that file the
' loader fills the ground and door offsets and the adjustment buttons, and copies the frame into
' the current system's System.xml before calling subSystemFrameLoad. It then rebuilds four offset
' grids of 64-pixel cells, each sized from its TotRow and TotColumn entries and filled cell by
' cell through funButtonEinfuegen. The delete and save handlers share txtSystemSave with the
' loader, which copies the selected name into it and clears it for the two special entries.
Imports System.IO
Imports TinINI
Imports jalvoLor.modDeklaration
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls

Partial Public Class SystemSettingsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Resolves the selected entry to one XML file (filTemp), then reads its Setting section and
    ''' the sections Offset1 to Offset4 into the window's controls. The empty entry and a missing
    ''' special file only reset controls and return before any file is read.
    ''' </summary>
    Private Sub cboSystemSearch_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboSystemSearch.SelectionChanged
        If cboSystemSearch Is Nothing Then Exit Sub
        ' Removing the selected item in cmdSystemSearchDel_Click leaves SelectedIndex at -1, so
        ' that removal raises this event without loading anything.
        If cboSystemSearch.SelectedIndex = -1 Then Exit Sub
        ' filTemp is set on every path that reaches the reads after the Select; the paths that
        ' leave it Nothing all exit first.
        Dim filTemp As FileInfo = Nothing
        txtSystemSave.Text = CType(cboSystemSearch.SelectedItem, String)
        ' ToLower makes the special names match regardless of case, so "_LastConfig" in the list
        ' hits the "_lastconfig" branch.
        Select Case txtSystemSave.Text.ToLower
            Case ""
                txtSystemSave.Text = ""
                ' Going through index 1 before 0 makes the final 0 a real change, so WPF raises a
                ' selection change for each combo even when it already stood at 0.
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
                ' These are the same defaults the offset blocks below fall back to when the file
                ' holds no numeric value.
                txtSystemOffset01.Text = ""
                txtSystemOffset02.Text = ""
                txtSystemOffset03.Text = ""
                txtSystemOffset04.Text = ""
                txtSystemYRaster01.Text = "0"
                txtSystemYRaster02.Text = "0"
                txtSystemYRaster03.Text = "0"
                txtSystemYRaster04.Text = "0"
                ' Leaves the four offset grids as they were, because the rebuild code below is
                ' never reached.
                Exit Sub
            Case "_lastconfig"
                txtSystemSave.Text = ""
                ' The file name is "SG" plus the last segment of the current system path; for a
                ' system folder ending in "Wall7" this gives "SGWall7.xml" in strBrowserLocalPath.
                ' The shared field filSGSystemLastInsertXML is overwritten with it.
                filSGSystemLastInsertXML = New FileInfo(strBrowserLocalPath & strTrennzeichen & "SG" & Path.GetFileName(strSGSystemAktuellPath) & ".xml")
                ' When the file is absent only the size combos are reset; unlike the empty entry,
                ' the offset and raster text boxes keep their values.
                If filSGSystemLastInsertXML.Exists = False Then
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
                    Exit Sub
                Else
                    ' The special file is then loaded exactly like a named preset.
                    filTemp = filSGSystemLastInsertXML
                End If
            ' Same handling as _LastConfig, but with the prefix "SGChoose", e.g.
            ' "SGChooseWall7.xml".
            Case "_lastchoose"
                txtSystemSave.Text = ""
                filSGSystemLastInsertXML = New FileInfo(strBrowserLocalPath & strTrennzeichen & "SGChoose" & Path.GetFileName(strSGSystemAktuellPath) & ".xml")
                If filSGSystemLastInsertXML.Exists = False Then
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
                    Exit Sub
                Else
                    filTemp = filSGSystemLastInsertXML
                End If
            Case Else
                ' A named preset is <name>.xml in dirSGSystemConfig; its existence is not checked
                ' here, so the reads below go to the file name as built.
                filTemp = New FileInfo(dirSGSystemConfig.FullName & strTrennzeichen & cboSystemSearch.SelectedItem & ".xml")
        End Select

        ' One clsXML instance serves every read and the write below; each call is given the file
        ' path, a section and a key.
        Dim altxtInsertSystemName As clsXML = New TinINI.clsXML
        txtSystemOffsetGround.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Setting", "OffsetGround").Trim
        txtSystemOffsetDoor.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Setting", "OffsetDoor").Trim
        ' Selecting a preset writes its Frame value into the current system's System.xml at once,
        ' before anything is saved through cmdSystemSave.
        altxtInsertSystemName.funXMLWertSchreiben(strSGSystemAktuellPath & strTrennzeichen & "System.xml", "Setting", "SystemFrame", altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Setting", "Frame").Trim)
        ' Only the exact trimmed text "Center" selects center; any other value, including an empty
        ' one, selects left.
        If altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Setting", "Adjustment").Trim = "Center" Then
            cmdSystemAdjustmentLeft.IsChecked = False : cmdSystemAdjustmentCenter.IsChecked = True
        Else
            cmdSystemAdjustmentLeft.IsChecked = True : cmdSystemAdjustmentCenter.IsChecked = False
        End If


        ' Called after SystemFrame has been written into System.xml; keep that order when moving
        ' either step.
        subSystemFrameLoad()
        '#### Einfügen Offset ####
        Dim blnLastInsert As Boolean = False

        '###### Offset1 ######
        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset1", "TotRow").Trim) Then
            ' Setting Text lets the combo select the matching item, and the rebuild loops below
            ' use that SelectedIndex, not the text itself.
            cboSystemOffset01H.Text = "1"
        Else
            cboSystemOffset01H.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset1", "TotRow").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset1", "TotColumn").Trim) Then
            cboSystemOffset01B.Text = "1"
        Else
            cboSystemOffset01B.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset1", "TotColumn").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset1", "Offset").Trim) Then
            ' A missing or non-numeric offset leaves the field empty rather than zero.
            txtSystemOffset01.Text = ""
        Else
            txtSystemOffset01.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset1", "Offset").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset1", "YRasterCor").Trim) Then
            ' A non-numeric YRasterCor in Offset1 defaults to "0" and sets blnLastInsert, which
            ' the later offset blocks test.
            txtSystemYRaster01.Text = "0"
            blnLastInsert = True
        Else
            txtSystemYRaster01.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset1", "YRasterCor").Trim
        End If

        ' If clearing fails, the message is shown and the handler returns, leaving the later
        ' offset grids unchanged while earlier steps stay applied.
        Try
            gridSystemOffset01.ColumnDefinitions.Clear()
            gridSystemOffset01.RowDefinitions.Clear()
            gridSystemOffset01.Children.Clear()
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try

        gridSystemOffset01.ShowGridLines = False
        ' AllowDrop lets the grid receive drag-and-drop events.
        gridSystemOffset01.AllowDrop = True

        ' The loop runs from 0 to SelectedIndex, so SelectedIndex 2 gives 3 rows of 64 pixels; at
        ' -1 no rows are added.
        For i As Integer = 0 To cboSystemOffset01H.SelectedIndex
            Dim newRowDef As New RowDefinition()
            newRowDef.Height = New GridLength(64)
            gridSystemOffset01.RowDefinitions.Add(newRowDef)
        Next
        For i As Integer = 0 To cboSystemOffset01B.SelectedIndex
            Dim newColDef As New ColumnDefinition()
            newColDef.Width = New GridLength(64)
            gridSystemOffset01.ColumnDefinitions.Add(newColDef)
        Next

        ' Builds one Border per cell, in row order, each with a 10-pixel red-brown frame on white.
        For i As Integer = 0 To cboSystemOffset01H.SelectedIndex
            For i2 As Integer = 0 To cboSystemOffset01B.SelectedIndex
                Dim iBorder = New Border()

                iBorder.BorderThickness = New Thickness(10)
                iBorder.Background = New SolidColorBrush(Color.FromRgb(255, 255, 255))
                iBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(199, 112, 112))
                ' With 3 rows and 2 columns, the cell at row 1, column 1 gets 1*2 + 1*3 = 5, and
                ' the cell at row 2, column 0 gets 0 + 2*3 = 6.
                iBorder.Tag = i2 * gridSystemOffset01.ColumnDefinitions.Count + i * gridSystemOffset01.RowDefinitions.Count
                gridSystemOffset01.Children.Add(iBorder)

                Grid.SetRow(iBorder, i)
                Grid.SetColumn(iBorder, i2)
                ' The key is "CO" + column + "-" + row, both 1-based; + binds tighter than &, so
                ' row 0, column 1 reads "CO2-1". The value is taken relative to the current system
                ' path, and funButtonEinfuegen gets the cell's row, column and grid after the
                ' Border is already in that cell.
                funButtonEinfuegen(New FileInfo(strSGSystemAktuellPath & strTrennzeichen & altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset1", "CO" & i2 + 1 & "-" & i + 1).Trim), i, i2, gridSystemOffset01)
            Next
        Next
        '###### Offset1 ######


        '###### Offset2 ######
        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset2", "TotRow").Trim) Then
            ' Offset2 repeats the Offset1 steps against its own section, combos, text boxes and
            ' grid.
            cboSystemOffset02H.Text = "1"
        Else
            cboSystemOffset02H.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset2", "TotRow").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset2", "TotColumn").Trim) Then
            cboSystemOffset02B.Text = "1"
        Else
            cboSystemOffset02B.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset2", "TotColumn").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset2", "Offset").Trim) Then
            txtSystemOffset02.Text = ""
        Else
            txtSystemOffset02.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset2", "Offset").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset2", "YRasterCor").Trim) Then
            If blnLastInsert = False Then
                txtSystemYRaster02.Text = "0"
            Else
                txtSystemYRaster02.Text = "0"
            End If
        Else
            ' A numeric YRasterCor is copied as trimmed text; only the non-numeric case falls back
            ' to "0".
            txtSystemYRaster02.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset2", "YRasterCor").Trim
        End If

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
            Dim newRowDef As New RowDefinition()
            newRowDef.Height = New GridLength(64)
            gridSystemOffset02.RowDefinitions.Add(newRowDef)
        Next
        For i As Integer = 0 To cboSystemOffset02B.SelectedIndex
            Dim newColDef As New ColumnDefinition()
            newColDef.Width = New GridLength(64)
            gridSystemOffset02.ColumnDefinitions.Add(newColDef)
        Next

        For i As Integer = 0 To cboSystemOffset02H.SelectedIndex
            For i2 As Integer = 0 To cboSystemOffset02B.SelectedIndex
                Dim iBorder = New Border()
                iBorder.BorderThickness = New Thickness(10)
                iBorder.Background = New SolidColorBrush(Color.FromRgb(255, 255, 255))
                iBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(199, 112, 112))
                ' Same tag formula as Offset1, using this grid's own row and column counts.
                iBorder.Tag = i2 * gridSystemOffset02.ColumnDefinitions.Count + i * gridSystemOffset02.RowDefinitions.Count
                gridSystemOffset02.Children.Add(iBorder)

                Grid.SetRow(iBorder, i)
                Grid.SetColumn(iBorder, i2)
                ' Reads the cell keys from the Offset2 section; the key layout matches Offset1.
                funButtonEinfuegen(New FileInfo(strSGSystemAktuellPath & strTrennzeichen & altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset2", "CO" & i2 + 1 & "-" & i + 1).Trim), i, i2, gridSystemOffset02)
            Next
        Next

        '###### Offset2 ######


        '###### Offset3 ######
        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset3", "TotRow").Trim) Then
            ' Offset3 follows the same sequence, with "1" as the fallback size.
            cboSystemOffset03H.Text = "1"
        Else
            cboSystemOffset03H.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset3", "TotRow").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset3", "TotColumn").Trim) Then
            cboSystemOffset03B.Text = "1"
        Else
            cboSystemOffset03B.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset3", "TotColumn").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset3", "Offset").Trim) Then
            txtSystemOffset03.Text = ""
        Else
            txtSystemOffset03.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset3", "Offset").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset3", "YRasterCor").Trim) Then
            If blnLastInsert = False Then
                txtSystemYRaster03.Text = "0"
            Else
                txtSystemYRaster03.Text = "0"
            End If
        Else
            txtSystemYRaster03.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset3", "YRasterCor").Trim
        End If

        Try
            gridSystemOffset03.ColumnDefinitions.Clear()
            gridSystemOffset03.RowDefinitions.Clear()
            gridSystemOffset03.Children.Clear()
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try

        gridSystemOffset03.ShowGridLines = False
        gridSystemOffset03.AllowDrop = True

        For i As Integer = 0 To cboSystemOffset03H.SelectedIndex
            Dim newRowDef As New RowDefinition()
            newRowDef.Height = New GridLength(64)
            gridSystemOffset03.RowDefinitions.Add(newRowDef)
        Next
        For i As Integer = 0 To cboSystemOffset03B.SelectedIndex
            Dim newColDef As New ColumnDefinition()
            newColDef.Width = New GridLength(64)
            gridSystemOffset03.ColumnDefinitions.Add(newColDef)
        Next

        For i As Integer = 0 To cboSystemOffset03H.SelectedIndex
            For i2 As Integer = 0 To cboSystemOffset03B.SelectedIndex
                Dim iBorder = New Border()
                iBorder.BorderThickness = New Thickness(10)
                iBorder.Background = New SolidColorBrush(Color.FromRgb(255, 255, 255))
                iBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(199, 112, 112))
                iBorder.Tag = i2 * gridSystemOffset03.ColumnDefinitions.Count + i * gridSystemOffset03.RowDefinitions.Count
                gridSystemOffset03.Children.Add(iBorder)

                Grid.SetRow(iBorder, i)
                Grid.SetColumn(iBorder, i2)
                ' Cell keys for this grid come from the Offset3 section, e.g. "CO1-1" for the
                ' top-left cell.
                funButtonEinfuegen(New FileInfo(strSGSystemAktuellPath & strTrennzeichen & altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset3", "CO" & i2 + 1 & "-" & i + 1).Trim), i, i2, gridSystemOffset03)
            Next
        Next

        '###### Offset3 ######


        '###### Offset4 ######
        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset4", "TotRow").Trim) Then
            ' Offset4 is the last block; after it the handler ends with no further state change.
            cboSystemOffset04H.Text = "1"
        Else
            cboSystemOffset04H.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset4", "TotRow").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset4", "TotColumn").Trim) Then
            cboSystemOffset04B.Text = "1"
        Else
            cboSystemOffset04B.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset4", "TotColumn").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset4", "Offset").Trim) Then
            txtSystemOffset04.Text = ""
        Else
            txtSystemOffset04.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset4", "Offset").Trim
        End If

        If Not IsNumeric(altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset4", "YRasterCor").Trim) Then
            If blnLastInsert = False Then
                txtSystemYRaster04.Text = "0"
            Else
                txtSystemYRaster04.Text = "0"
            End If
        Else
            txtSystemYRaster04.Text = altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset4", "YRasterCor").Trim
        End If

        Try
            gridSystemOffset04.ColumnDefinitions.Clear()
            gridSystemOffset04.RowDefinitions.Clear()
            gridSystemOffset04.Children.Clear()
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try

        gridSystemOffset04.ShowGridLines = False
        gridSystemOffset04.AllowDrop = True

        For i As Integer = 0 To cboSystemOffset04H.SelectedIndex
            Dim newRowDef As New RowDefinition()
            newRowDef.Height = New GridLength(64)
            gridSystemOffset04.RowDefinitions.Add(newRowDef)
        Next
        For i As Integer = 0 To cboSystemOffset04B.SelectedIndex
            Dim newColDef As New ColumnDefinition()
            newColDef.Width = New GridLength(64)
            gridSystemOffset04.ColumnDefinitions.Add(newColDef)
        Next

        For i As Integer = 0 To cboSystemOffset04H.SelectedIndex
            For i2 As Integer = 0 To cboSystemOffset04B.SelectedIndex
                Dim iBorder = New Border()
                iBorder.BorderThickness = New Thickness(10)
                iBorder.Background = New SolidColorBrush(Color.FromRgb(255, 255, 255))
                iBorder.BorderBrush = New SolidColorBrush(Color.FromRgb(199, 112, 112))
                iBorder.Tag = i2 * gridSystemOffset04.ColumnDefinitions.Count + i * gridSystemOffset04.RowDefinitions.Count
                gridSystemOffset04.Children.Add(iBorder)

                Grid.SetRow(iBorder, i)
                Grid.SetColumn(iBorder, i2)
                ' This is the final cell fill; the whole rebuild issues two XML reads per numeric
                ' field plus one per cell.
                funButtonEinfuegen(New FileInfo(strSGSystemAktuellPath & strTrennzeichen & altxtInsertSystemName.funXMLWertLesen(filTemp.FullName, "Offset4", "CO" & i2 + 1 & "-" & i + 1).Trim), i, i2, gridSystemOffset04)
            Next
        Next


    End Sub

    ''' <summary>
    ''' Deletes the preset file named by the combo text and drops the entry from the list; the two
    ''' special entries are never deleted here.
    ''' </summary>
    Private Sub cmdSystemSearchDel_Click(sender As Object, e As RoutedEventArgs) Handles cmdSystemSearchDel.Click
        ' This comparison is case-sensitive, unlike the ToLower match in the selection handler.
        If cboSystemSearch.Text = "_LastConfig" Then Exit Sub
        If cboSystemSearch.Text = "_LastChoose" Then Exit Sub
        Dim filSystem As New FileInfo(dirSGSystemConfig.FullName & strTrennzeichen & cboSystemSearch.Text & ".xml")
        ' Not binds looser than =, so this reads Not (Exists = False), which means the file is
        ' deleted only when it exists.
        If Not filSystem.Exists = False Then
            Try
                filSystem.Delete()
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Sub
            End Try
        End If
        ' The list entry is removed even when no file existed. The file is found through Text,
        ' while the entry removed is SelectedItem.
        cboSystemSearch.Items.Remove(cboSystemSearch.SelectedItem)
        cboSystemSearch.Text = ""
        txtSystemSave.Text = ""
    End Sub

    Private Sub cmdSystemSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSystemSave.Click
        ' The loader clears txtSystemSave for _LastConfig and _LastChoose, so saving after
        ' choosing either needs a typed name.
        If txtSystemSave.Text = "" Then Exit Sub
        subVorlageSave()
    End Sub

End Class
