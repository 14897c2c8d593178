' Saves the current system-tab settings as an XML preset and, from the two start buttons, saves an
' automatic copy before inserting. subVorlageSave picks the target file from the name in
' txtSystemSave. It deletes any older file of that name, then writes the general settings. For
' each of the four offset blocks it writes the block's values, a running vertical position, the
' placed buttons and a matching junction-box file. The running position i is shared by all four
' blocks, so each block's YRaster depends on the blocks saved before it. The click handlers set a
' reserved name, call the save, then set strSGInsertDirection and call subInsertSG_Drag, in that
' order.
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO

Partial Public Class SystemSettingsWindow
    Inherits System.Windows.Window

#Region "System Tab"
    Sub subVorlageSave()

        ' An empty name saves nothing and shows no message.
        If txtSystemSave.Text = "" Then Exit Sub
        ' Running vertical total carried through all four blocks. It is a Double because raster
        ' corrections and the 0.5 gap can be fractional.
        Dim i As Double = 0
        Dim blSystemExist = False

        Dim objXMLFile As New TinINI.clsXML
        Dim fiSystemTarget As FileInfo

        ' The name is compared in lower case, so the "_LastConfig" set by the click handlers
        ' matches here. The two reserved names clear the text box and are never added to
        ' cboSystemSearch.
        Select Case txtSystemSave.Text.ToLower
            Case "_lastconfig"
                ' The file name is "SG" plus the last path segment of strSGSystemAktuellPath. For
                ' example, a path ending in "Sys1" gives SGSys1.xml in strBrowserLocalPath.
                fiSystemTarget = New FileInfo(strBrowserLocalPath & strTrennzeichen & "SG" & System.IO.Path.GetFileName(strSGSystemAktuellPath) & ".xml")
                txtSystemSave.Text = ""
            Case "_lastchoose"
                fiSystemTarget = New FileInfo(strBrowserLocalPath & strTrennzeichen & "SGChoose" & System.IO.Path.GetFileName(strSGSystemAktuellPath) & ".xml")
                txtSystemSave.Text = ""
            Case Else
                ' Linear search so that a name already listed in the combo box is not added a
                ' second time.
                For intI = 0 To cboSystemSearch.Items.Count - 1
                    If txtSystemSave.Text = cboSystemSearch.Items(intI) Then
                        blSystemExist = True
                        Exit For
                    End If
                Next
                If blSystemExist = False Then
                    cboSystemSearch.Items.Add(txtSystemSave.Text)
                End If
                ' Any other name becomes the file name directly under dirSGSystemConfig.
                fiSystemTarget = New FileInfo(dirSGSystemConfig.FullName & strTrennzeichen & txtSystemSave.Text & ".xml")
        End Select

        ' If the delete fails, for example on a locked file, the message is shown and the method
        ' returns before any write, so the old file stays as it was.
        If fiSystemTarget.Exists = True Then
            Try
                fiSystemTarget.Delete()
            Catch err As Exception
                MsgBox(err.Message)
                Exit Sub
            End Try
        End If

        ' Text box values are written as typed, without any numeric check.
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Setting", "OffsetGround", txtSystemOffsetGround.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Setting", "OffsetDoor", txtSystemOffsetDoor.Text)
        ' Frame is not taken from a control. It is read from System.xml in the current system
        ' folder and trimmed.
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Setting", "Frame", objXMLFile.funXMLWertLesen(strSGSystemAktuellPath & strTrennzeichen & "System.xml", "Setting", "SystemFrame").Trim())

        ' IsChecked is nullable, so both False and Nothing lead to "Center".
        If cmdSystemAdjustmentLeft.IsChecked = True Then
            objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Setting", "Adjustment", "Left")
        Else
            objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Setting", "Adjustment", "Center")
        End If

        ' All four raw values of a block are written even when they are empty, so a preset also
        ' records blank blocks.
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset1", "TotRow", cboSystemOffset01H.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset1", "TotColumn", cboSystemOffset01B.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset1", "Offset", txtSystemOffset01.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset1", "YRasterCor", txtSystemYRaster01.Text)
        ' YRaster is written only when both the offset and the raster correction are filled. A
        ' skipped block leaves i unchanged, so the next filled block continues from the last
        ' filled one.
        If txtSystemOffset01.Text <> "" Then
            If txtSystemYRaster01.Text <> "" Then
                ' When the frame is not "X", a 0.5 gap is added once the total is non-zero.
                ' Example: row 1 YRasterCor 2, height 4 gives YRaster 2 and total 6. Row 2
                ' YRasterCor 1 then gives 6 + 1 + 0.5 = 7.5. With frame "X" it would be 7. The
                ' test is on i = 0, not on the row number. CDbl uses the current culture and
                ' raises on non-numeric text. On failure the message is shown and the rest of
                ' the save goes on.
                Try
                    If strSystemFrame = "X" Then i = i + CDbl(txtSystemYRaster01.Text) Else If i = 0 Then i = i + CDbl(txtSystemYRaster01.Text) Else i = i + CDbl(txtSystemYRaster01.Text) + 0.5
                    objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset1", "YRaster", CStr(i))
                    ' The block height is added after YRaster is written, so the next block starts
                    ' below this one. If the height is not numeric, the exception comes after
                    ' YRaster is already written, and i keeps the raster but not the height.
                    i = i + CDbl(cboSystemOffset01H.Text)
                Catch err As Exception
                    MsgBox(err.Message)
                End Try
            End If
        End If

        Try
            ' Each Button whose Tag ends in ".prb" is stored under a 1-based key
            ' "CO<column>-<row>". For example, column 0 and row 2 give "CO1-3". intSGColumn and
            ' intSGRow are class fields and are overwritten here.
            For intI = 0 To gridSystemOffset01.Children.Count - 1
                If TypeOf gridSystemOffset01.Children(intI) Is Button Then
                    Dim btnSystem As Button = CType(gridSystemOffset01.Children(intI), Button)
                    ' CStr of a missing Tag gives an empty string, which has no extension, so the
                    ' button is skipped.
                    If IO.Path.GetExtension(CStr(btnSystem.Tag)) = ".prb" Then
                        intSGColumn = Grid.GetColumn(wpfTinELSwitchGroup.gridSystemOffset01.Children(intI))
                        intSGRow = Grid.GetRow(wpfTinELSwitchGroup.gridSystemOffset01.Children(intI))
                        ' The stored value is the Tag with strSGSystemAktuellPath and one
                        ' separator character cut off, so it is relative to the current system
                        ' folder. A Tag shorter than that path throws. One Try covers the whole
                        ' loop, so the remaining buttons of this block are then not saved.
                        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset1", "CO" & (intSGColumn + 1) & "-" & (intSGRow + 1), CStr(btnSystem.Tag.Substring(strSGSystemAktuellPath.Length + 1)))
                    End If
                End If
            Next
        Catch err As Exception
            MsgBox(err.Message)
        End Try
        Try
            ' The junction box is the first .prb file whose name contains "<columns>x<rows>_". For
            ' example, 3 columns and 2 rows look for "3x2_". Only the first match is written, and
            ' no match writes no key. GetFiles does not promise an order, so with several matches
            ' the chosen one can vary.
            Dim dirSystemSearch As FileInfo() = dirSGSystemJunctionBox.GetFiles("*.prb")
            For Each fiSystemJunctionBox As FileInfo In dirSystemSearch
                If (fiSystemJunctionBox.Name.IndexOf(cboSystemOffset01B.Text & "x" & cboSystemOffset01H.Text & "_") <> -1) Then
                    objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset1", "JunctionBox", CStr(fiSystemJunctionBox.FullName.Substring(strSGSystemAktuellPath.Length + 1)))
                    Exit For
                End If
            Next
        Catch err As Exception
            MsgBox(err.Message)
        End Try

        ' Offset2 repeats the Offset1 steps with its own controls. The running total i carries
        ' over from Offset1.
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset2", "TotRow", cboSystemOffset02H.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset2", "TotColumn", cboSystemOffset02B.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset2", "Offset", txtSystemOffset02.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset2", "YRasterCor", txtSystemYRaster02.Text)
        If txtSystemOffset02.Text <> "" Then
            If txtSystemYRaster02.Text <> "" Then
                Try
                    If strSystemFrame = "X" Then i = i + CDbl(txtSystemYRaster02.Text) Else If i = 0 Then i = i + CDbl(txtSystemYRaster02.Text) Else i = i + CDbl(txtSystemYRaster02.Text) + 0.5
                    objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset2", "YRaster", CStr(i))
                    i = i + CDbl(cboSystemOffset02H.Text)
                Catch err As Exception
                    MsgBox(err.Message)
                End Try
            End If
        End If
        ' Button positions for Offset2 are stored under the same "CO" key scheme, inside this
        ' block's own section.
        Try
            For intI = 0 To gridSystemOffset02.Children.Count - 1
                If TypeOf gridSystemOffset02.Children(intI) Is Button Then
                    Dim btnSystem As Button = CType(gridSystemOffset02.Children(intI), Button)
                    If IO.Path.GetExtension(CStr(btnSystem.Tag)) = ".prb" Then
                        intSGColumn = Grid.GetColumn(wpfTinELSwitchGroup.gridSystemOffset02.Children(intI))
                        intSGRow = Grid.GetRow(wpfTinELSwitchGroup.gridSystemOffset02.Children(intI))
                        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset2", "CO" & (intSGColumn + 1) & "-" & (intSGRow + 1), CStr(btnSystem.Tag.Substring(strSGSystemAktuellPath.Length + 1)))
                    End If
                End If
            Next
        Catch err As Exception
            MsgBox(err.Message)
        End Try
        ' Same junction-box lookup, built from Offset2's column and row counts.
        Try
            Dim dirSystemSearch As FileInfo() = dirSGSystemJunctionBox.GetFiles("*.prb")
            For Each fiSystemJunctionBox As FileInfo In dirSystemSearch
                If (fiSystemJunctionBox.Name.IndexOf(cboSystemOffset02B.Text & "x" & cboSystemOffset02H.Text & "_") <> -1) Then
                    objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset2", "JunctionBox", CStr(fiSystemJunctionBox.FullName.Substring(strSGSystemAktuellPath.Length + 1)))
                    Exit For
                End If
            Next
        Catch err As Exception
            MsgBox(err.Message)
        End Try

        ' Offset3 uses the same steps, and its YRaster continues from whatever total Offset1 and
        ' Offset2 left in i.
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset3", "TotRow", cboSystemOffset03H.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset3", "TotColumn", cboSystemOffset03B.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset3", "Offset", txtSystemOffset03.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset3", "YRasterCor", txtSystemYRaster03.Text)
        If txtSystemOffset03.Text <> "" Then
            If txtSystemYRaster03.Text <> "" Then
                Try
                    If strSystemFrame = "X" Then i = i + CDbl(txtSystemYRaster03.Text) Else If i = 0 Then i = i + CDbl(txtSystemYRaster03.Text) Else i = i + CDbl(txtSystemYRaster03.Text) + 0.5
                    objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset3", "YRaster", CStr(i))
                    i = i + CDbl(cboSystemOffset03H.Text)
                Catch err As Exception
                    MsgBox(err.Message)
                End Try
            End If
        End If
        Try
            For intI = 0 To gridSystemOffset03.Children.Count - 1
                If TypeOf gridSystemOffset03.Children(intI) Is Button Then
                    Dim btnSystem As Button = CType(gridSystemOffset03.Children(intI), Button)
                    If IO.Path.GetExtension(CStr(btnSystem.Tag)) = ".prb" Then
                        intSGColumn = Grid.GetColumn(wpfTinELSwitchGroup.gridSystemOffset03.Children(intI))
                        intSGRow = Grid.GetRow(wpfTinELSwitchGroup.gridSystemOffset03.Children(intI))
                        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset3", "CO" & (intSGColumn + 1) & "-" & (intSGRow + 1), CStr(btnSystem.Tag.Substring(strSGSystemAktuellPath.Length + 1)))
                    End If
                End If
            Next
        Catch err As Exception
            MsgBox(err.Message)
        End Try
        Try
            Dim dirSystemSearch As FileInfo() = dirSGSystemJunctionBox.GetFiles("*.prb")
            For Each fiSystemJunctionBox As FileInfo In dirSystemSearch
                If (fiSystemJunctionBox.Name.IndexOf(cboSystemOffset03B.Text & "x" & cboSystemOffset03H.Text & "_") <> -1) Then
                    objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset3", "JunctionBox", CStr(fiSystemJunctionBox.FullName.Substring(strSGSystemAktuellPath.Length + 1)))
                    Exit For
                End If
            Next
        Catch err As Exception
            MsgBox(err.Message)
        End Try


        ' Offset4 is the last block. Its height is added to i, but nothing after it reads the
        ' total.
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset4", "TotRow", cboSystemOffset04H.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset4", "TotColumn", cboSystemOffset04B.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset4", "Offset", txtSystemOffset04.Text)
        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset4", "YRasterCor", txtSystemYRaster04.Text)
        If txtSystemOffset04.Text <> "" Then
            If txtSystemYRaster04.Text <> "" Then
                Try
                    If strSystemFrame = "X" Then i = i + CDbl(txtSystemYRaster04.Text) Else If i = 0 Then i = i + CDbl(txtSystemYRaster04.Text) Else i = i + CDbl(txtSystemYRaster04.Text) + 0.5
                    objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset4", "YRaster", CStr(i))
                    i = i + CDbl(cboSystemOffset04H.Text)
                Catch err As Exception
                    MsgBox(err.Message)
                End Try
            End If
        End If
        Try
            For intI = 0 To gridSystemOffset04.Children.Count - 1
                If TypeOf gridSystemOffset04.Children(intI) Is Button Then
                    Dim btnSystem As Button = CType(gridSystemOffset04.Children(intI), Button)
                    If IO.Path.GetExtension(CStr(btnSystem.Tag)) = ".prb" Then
                        intSGColumn = Grid.GetColumn(wpfTinELSwitchGroup.gridSystemOffset04.Children(intI))
                        intSGRow = Grid.GetRow(wpfTinELSwitchGroup.gridSystemOffset04.Children(intI))
                        objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset4", "CO" & (intSGColumn + 1) & "-" & (intSGRow + 1), CStr(btnSystem.Tag.Substring(strSGSystemAktuellPath.Length + 1)))
                    End If
                End If
            Next
        Catch err As Exception
            MsgBox(err.Message)
        End Try
        Try
            Dim dirSystemSearch As FileInfo() = dirSGSystemJunctionBox.GetFiles("*.prb")
            For Each fiSystemJunctionBox As FileInfo In dirSystemSearch
                If (fiSystemJunctionBox.Name.IndexOf(cboSystemOffset04B.Text & "x" & cboSystemOffset04H.Text & "_") <> -1) Then
                    objXMLFile.funXMLWertSchreiben(fiSystemTarget.FullName, "Offset4", "JunctionBox", CStr(fiSystemJunctionBox.FullName.Substring(strSGSystemAktuellPath.Length + 1)))
                    Exit For
                End If
            Next
        Catch err As Exception
            MsgBox(err.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the current settings under the reserved name before inserting, so the last
    ''' configuration is on disk when subInsertSG_Drag runs. The save also clears txtSystemSave
    ''' again.
    ''' </summary>
    Private Sub cmdStartLeft_Click(sender As Object, e As RoutedEventArgs) Handles cmdStartLeft.Click

        txtSystemSave.Text = "_LastConfig"
        subVorlageSave()
        ' The direction is set only after the save, right before the insert that uses it.
        strSGInsertDirection = "L"
        subInsertSG_Drag()

    End Sub

    ''' <summary>
    ''' Same sequence as cmdStartLeft_Click, with the insert direction "R".
    ''' </summary>
    Private Sub cmdStartRight_Click(sender As Object, e As RoutedEventArgs) Handles cmdStartRight.Click

        txtSystemSave.Text = "_LastConfig"
        subVorlageSave()
        strSGInsertDirection = "R"
        subInsertSG_Drag()

    End Sub

#End Region

End Class
