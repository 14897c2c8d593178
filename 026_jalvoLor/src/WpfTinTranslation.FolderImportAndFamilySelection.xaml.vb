Imports Autodesk.Revit.UI
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Partial Public Class WpfTinTranslation
    Inherits Window

    Private Sub CmdEFExcelFolder_Click(sender As Object, e As RoutedEventArgs) Handles CmdEFExcelFolder.Click
        ' The chosen workbook path goes into TxtEFExcelFolder, which CmdEFFromExcel_Click later
        ' reads.
        Dim dlg = New System.Windows.Forms.OpenFileDialog() With {.Filter = "Excel files (*.xlsx)|*.xlsx"}

        If dlg.ShowDialog() = Forms.DialogResult.OK Then
            TxtEFExcelFolder.Text = dlg.FileName
        End If
    End Sub

    Private Sub CmdEFFromExcel_Click(sender As Object, e As RoutedEventArgs) Handles CmdEFFromExcel.Click

        ' An empty or missing path ends the import silently, before Excel is started.
        If TxtEFExcelFolder.Text = "" Then Exit Sub
        If Not File.Exists(TxtEFExcelFolder.Text) Then Exit Sub

        ' These are declared without a type, so every Excel call below is late-bound through COM.
        Dim Excel
        Dim wb
        Dim sheet
        Dim sheetvals
        Dim vals(,) As Object = Nothing
        Dim sFolder As String = ""
        Dim bolFolder As Boolean = False
        Dim bolFolderOpen As Boolean = False
        Dim xmlDoc As New Xml.XmlDocument
        Dim [Lib] As New clsXML

        ' Excel is started outside the Try, so a failure here is not caught by this method's
        ' handlers.
        Excel = CreateObject("Excel.Application")
        Try
            wb = Excel.Workbooks.Open(TxtEFExcelFolder.Text)
            sheet = wb.Worksheets(1)
            sheetvals = sheet.UsedRange
            vals = sheetvals.Value
            Excel.Visible = True
            If Not IsNothing(vals) Then
                ' Excel returns the used range as a 1-based array, so i = 2 skips the header row
                ' and column indexes start at 1.
                For i = 2 To vals.GetUpperBound(0)
                    ' Column 1 marks the row kind. An empty cell resets the current file, so later
                    ' "Folder Name" rows are ignored until the next "Path Name". Rows with any
                    ' other text leave the state unchanged.
                    Select Case vals(i, 1)
                        Case Nothing
                            sFolder = ""
                            bolFolder = False
                            bolFolderOpen = False
                        Case "Path Name"
                            If vals(i, 2) IsNot Nothing Then
                                sFolder = vals(i, 2)

                                ' An existing file is written to directly. Otherwise a new one is
                                ' created only if the folder around "\Gruppe.xml" exists.
                                If File.Exists(sFolder) Then
                                    bolFolder = True
                                Else
                                    If Directory.Exists(sFolder.Replace("\Gruppe.xml", "")) Then
                                        xmlDoc = New Xml.XmlDocument
                                        ' The skeleton file has a tinprb1 root and one Folder
                                        ' element with Name, Name1, Name2 and Name3 children. Only
                                        ' Name is filled.
                                        xmlDoc.PrependChild(xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "yes"))
                                        Dim rootnode As Xml.XmlNode = xmlDoc.CreateElement("tinprb1")
                                        xmlDoc.AppendChild(rootnode)

                                        Dim rootnode1 As Xml.XmlNode = xmlDoc.CreateElement("Folder")
                                        Dim rootnode2 As Xml.XmlNode = rootnode1.AppendChild(xmlDoc.CreateElement("Name"))
                                        Dim dir As DirectoryInfo = New DirectoryInfo(sFolder.Replace("\Gruppe.xml", ""))
                                        ' For "D:\Lib\Walls\Gruppe.xml", dir.Name is "Walls" and
                                        ' Name becomes "Walls". A folder named "Walls.v2" would
                                        ' give "Walls", since the extension is stripped.
                                        rootnode2.InnerText = Path.GetFileNameWithoutExtension(dir.Name)
                                        rootnode2 = Nothing
                                        rootnode1.AppendChild(xmlDoc.CreateElement("Name1"))
                                        rootnode1.AppendChild(xmlDoc.CreateElement("Name2"))
                                        rootnode1.AppendChild(xmlDoc.CreateElement("Name3"))

                                        rootnode.AppendChild(rootnode1)

                                        xmlDoc.Save(sFolder)
                                        bolFolder = True
                                    Else
                                        ' No file is written for this row, and the message names
                                        ' the missing folder.
                                        System.Windows.MessageBox.Show("Ordner nicht gefunden:" & vbCrLf & sFolder.Replace("\Gruppe.xml", ""))
                                    End If
                                End If
                            End If

                        Case "Folder Name"
                            ' Folder names are written only into the file resolved by a preceding
                            ' "Path Name" row.
                            If bolFolder = True Then
                                If chkImportExcelFolderName.IsChecked = True Then
                                    ' Columns 2 to 5 feed Name, Name1, Name2 and Name3, each gated
                                    ' by its own checkbox. An empty cell becomes "", so the
                                    ' element is written as empty text.
                                    If vals(i, 2) Is Nothing Then vals(i, 2) = ""
                                    ' The call passes the target file, the parent element
                                    ' "Folder", the child element name and the cell text.
                                    [Lib].funXMLWertSchreiben(sFolder, "Folder", "Name", vals(i, 2).ToString)
                                End If
                                If chkImportExcelFolderName1.IsChecked = True Then
                                    If vals(i, 3) Is Nothing Then vals(i, 3) = ""
                                    [Lib].funXMLWertSchreiben(sFolder, "Folder", "Name1", vals(i, 3).ToString)
                                End If
                                If chkImportExcelFolderName2.IsChecked = True Then
                                    If vals(i, 4) Is Nothing Then vals(i, 4) = ""
                                    [Lib].funXMLWertSchreiben(sFolder, "Folder", "Name2", vals(i, 4).ToString)
                                End If
                                If chkImportExcelFolderName3.IsChecked = True Then
                                    If vals(i, 5) Is Nothing Then vals(i, 5) = ""
                                    [Lib].funXMLWertSchreiben(sFolder, "Folder", "Name3", vals(i, 5).ToString)
                                End If
                            End If

                    End Select
                Next

            End If

        Catch ex As Exception
            ' An error stops the row loop. Files already written by earlier rows stay changed.
            MsgBox(ex.Message)
        End Try

        ' Cleanup runs whether or not the import failed. All workbooks are closed before Quit.
        Try
            Excel.UserControl = True
            Excel.Workbooks.Close()
            Excel.Quit()
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' sheet and wb are still Nothing if opening the workbook failed, so only the objects
            ' that were obtained are released.
            If sheet IsNot Nothing Then ReleaseObject(sheet)
            If wb IsNot Nothing Then ReleaseObject(wb)
            ReleaseObject(Excel)
        End Try

        sheet = Nothing
        wb = Nothing
        Excel = Nothing

        ' This message also appears after an error message from the first Try.
        MsgBox("Erfolgreich abgeschlossen")
    End Sub


    Private Sub CmdStartFolder_Click(sender As Object, e As RoutedEventArgs) Handles CmdStartFolder.Click

        Dim dlg = New System.Windows.Forms.FolderBrowserDialog()
        ' The dialog starts in the public documents folder plus strProjectBoxName.
        dlg.SelectedPath = "C:\Users\Public\Documents\" & strProjectBoxName

        If dlg.ShowDialog() = Forms.DialogResult.OK Then
            TxtStartFolder.Text = dlg.SelectedPath
        End If

    End Sub

    Private Sub CmdParameterFolder_Click(sender As Object, e As RoutedEventArgs) Handles CmdParameterFolder.Click
        Dim dlg = New System.Windows.Forms.FolderBrowserDialog()
        dlg.SelectedPath = "C:\Users\Public\Documents\" & strProjectBoxName

        If dlg.ShowDialog() = Forms.DialogResult.OK Then
            TxtParameterFolder.Text = dlg.SelectedPath

            Dim di As New DirectoryInfo(TxtParameterFolder.Text)
            ' Only .txt files directly in the chosen folder are read, not those in subfolders.
            Dim aryFi As FileInfo() = di.GetFiles("*.txt")
            Dim fi As FileInfo
            For Each fi In aryFi

                ' Encoding.Default reads the file with the system's ANSI code page.
                Dim objReaderR As New StreamReader(fi.FullName, System.Text.Encoding.Default)
                Dim strR1 As String = objReaderR.ReadToEnd()
                objReaderR.Close()
                objReaderR = Nothing

                ' The split is on CRLF, and i starts at 1, so the first line of each file is never
                ' checked.
                Dim sFile1() As String = Split(strR1, vbNewLine)
                For i As Integer = 1 To UBound(sFile1)
                    If sFile1(i).ToString.StartsWith("PARAM") Then
                        ' The line is split on tabs. For "PARAM<tab>g<tab>Width", field 1 ("g")
                        ' becomes Guid and field 2 ("Width") becomes Name.
                        Dim sFile2() As String = Split(sFile1(i), vbTab)

                        ' LstParameter is never cleared, so choosing the folder again appends the
                        ' same parameters a second time.
                        LstParameter.Items.Add(New ClsAdd_Parameter() With {.Guid = sFile2(1), .Name = sFile2(2)})
                    End If

                Next

                ' The list view is sorted by Name ascending, and the sort is re-applied after each
                ' file.
                Dim view As ICollectionView = LstParameter.Items
                view.SortDescriptions.Clear()
                Dim sd As New SortDescription("Name", ListSortDirection.Ascending)
                view.SortDescriptions.Add(sd)
                view.Refresh()

            Next

        End If

    End Sub

    Private Sub CmdStartSearch_Click(sender As Object, e As RoutedEventArgs) Handles CmdStartSearch.Click
        If TxtStartFolder.Text = "" Then Exit Sub
        If Not Directory.Exists(TxtStartFolder.Text) Then Exit Sub

        Forms.Cursor.Current = Forms.Cursors.WaitCursor

        ' The earlier results are cleared before each search. Any error in the search ends it
        ' with its message and keeps the matches added so far.
        CollectionPRB.Clear()

        Try
            Dim di As New DirectoryInfo(TxtStartFolder.Text)
            If di.Exists Then
                ' Each match from the searcher is handled as a FileInfo below.
                Dim DirSearcher As New FileSearcher("*.prb")
                DirSearcher.Search(TxtStartFolder.Text, True)

                For Each fi As FileInfo In DirSearcher.Matches
                    ' DisplayPath is the folder with the start text removed. For start "C:\A" and
                    ' file "C:\A\B\x.prb" it is "\B".
                    CollectionPRB.Add(New DataPRB With {.Name = fi.FullName, .DisplayName = fi.Name, .DisplayPath = fi.DirectoryName.Replace(TxtStartFolder.Text, "")})
                Next

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Forms.Cursor.Current = Forms.Cursors.Default
    End Sub


    Private Sub CmdSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles CmdSelectAll.Click
        If LstPRB.Items.Count = 0 Then Exit Sub

        ' The loop runs backwards because removing from CollectionPRB shrinks LstPRB.Items. The
        ' moved items therefore arrive in LstSelect in reverse order.
        For i As Integer = LstPRB.Items.Count - 1 To 0 Step -1
            Dim DP As DataPRB = LstPRB.Items(i)
            CollectionPRB.Remove(DP)
            LstSelect.Items.Add(DP)
        Next

        If LstSelect.Items.Count <> 0 Then
            ' The export button is shown only while at least one family is selected.
            CmdFamilyXMLToExcel.Visibility = Visibility.Visible
        Else
            CmdFamilyXMLToExcel.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub CmdSelectAllOff_Click(sender As Object, e As RoutedEventArgs) Handles CmdSelectAllOff.Click
        ' Items returned to CollectionPRB are appended at its end, not put back at their earlier
        ' positions.
        For i As Integer = LstSelect.Items.Count - 1 To 0 Step -1
            Dim DP As DataPRB = LstSelect.Items(i)
            LstSelect.Items.Remove(DP)
            CollectionPRB.Add(DP)
        Next

        CmdFamilyXMLToExcel.Visibility = Visibility.Collapsed
    End Sub

    Private Sub CmdSelectOn_Click(sender As Object, e As RoutedEventArgs) Handles CmdSelectOn.Click
        If LstPRB.SelectedItems.Count = 0 Then Exit Sub

        ' SelectedItems shrinks as each item leaves CollectionPRB, so counting down keeps each
        ' index valid.
        For i As Integer = LstPRB.SelectedItems.Count - 1 To 0 Step -1
            Dim DP As DataPRB = LstPRB.SelectedItems(i)
            CollectionPRB.Remove(DP)
            LstSelect.Items.Add(DP)
        Next

        If LstSelect.Items.Count <> 0 Then
            CmdFamilyXMLToExcel.Visibility = Visibility.Visible
        Else
            CmdFamilyXMLToExcel.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub CmdSelectOnOff_Click(sender As Object, e As RoutedEventArgs) Handles CmdSelectOnOff.Click
        If LstSelect.SelectedItems.Count > 0 Then
            ' Only the selected items move back, counting down for the same reason.
            For i As Integer = LstSelect.SelectedItems.Count - 1 To 0 Step -1
                Dim DP As DataPRB = LstSelect.SelectedItems(i)
                LstSelect.Items.Remove(DP)
                CollectionPRB.Add(DP)
            Next

        End If
        If LstSelect.Items.Count = 0 Then CmdFamilyXMLToExcel.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Using the preview mouse-down lets a press on the button start the drag.
    ''' </summary>
    Private Sub CmdFamilyXMLToExcel_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles CmdFamilyXMLToExcel.PreviewMouseLeftButtonDown
        If LstSelect.Items.Count = 0 Then
            System.Windows.Forms.MessageBox.Show("no Family selected")
        Else

            intTranslationArt = 0   ' 0=Excel 1=Bibliothek
            ' The overwrite choice is read into the shared field before the drop handler runs.
            bolParameterueberschreiben = chkParameterueberschreiben.IsChecked

            strRFAName = ""
            ' The WPF drag runs first with an empty strRFAName. The Revit drop with
            ' LoadedTranslationDropHandler starts only after that call returns.
            DragDrop.DoDragDrop(Me, strRFAName, System.Windows.DragDropEffects.Copy)

            Dim DropProgramm As New LoadedTranslationDropHandler
            UIApplication.DoDragDrop(strRFAName, DropProgramm)

        End If

    End Sub

    '#################################################################

    Private Sub CmdParaStartFolder_Click(sender As Object, e As RoutedEventArgs) Handles CmdParaStartFolder.Click

        Dim dlg = New System.Windows.Forms.FolderBrowserDialog()
        dlg.SelectedPath = "C:\Users\Public\Documents\" & strProjectBoxName

        If dlg.ShowDialog() = Forms.DialogResult.OK Then
            TxtParaStartFolder.Text = dlg.SelectedPath
        End If
    End Sub

    Private Sub CmdParaStartSearch_Click(sender As Object, e As RoutedEventArgs) Handles CmdParaStartSearch.Click
        If TxtParaStartFolder.Text = "" Then Exit Sub
        If Not Directory.Exists(TxtParaStartFolder.Text) Then Exit Sub

        Forms.Cursor.Current = Forms.Cursors.WaitCursor

        ' The old results are cleared first. On an error the matches added so far stay in the
        ' list.
        CollectionParaPRB.Clear()

        Try
            Dim di As New DirectoryInfo(TxtParaStartFolder.Text)
            If di.Exists Then
                Dim DirSearcher As New FileSearcher("*.prb")
                DirSearcher.Search(TxtParaStartFolder.Text, True)

                For Each fi As FileInfo In DirSearcher.Matches
                    ' This tab stores only the full path in Name and leaves the display fields
                    ' unset.
                    CollectionParaPRB.Add(New DataPRB With {.Name = fi.FullName})
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Forms.Cursor.Current = Forms.Cursors.Default
    End Sub

    Private Sub CmdParaSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles CmdParaSelectAll.Click
        If LstParaPRB.Items.Count = 0 Then Exit Sub

        ' Names are copied, not moved, so repeated clicks add the same path more than once.
        For i As Integer = 0 To LstParaPRB.Items.Count - 1
            LstParaSelect.Items.Add(LstParaPRB.Items(i).Name)
        Next
        If LstParaSelect.Items.Count <> 0 Then
            CmdParaFamilyXMLToExcel.Visibility = Visibility.Visible
        Else
            CmdParaFamilyXMLToExcel.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub CmdParaSelectAllOff_Click(sender As Object, e As RoutedEventArgs) Handles CmdParaSelectAllOff.Click
        LstParaSelect.Items.Clear()
        CmdParaFamilyXMLToExcel.Visibility = Visibility.Collapsed
    End Sub

    Private Sub CmdParaSelectOn_Click(sender As Object, e As RoutedEventArgs) Handles CmdParaSelectOn.Click
        If LstParaPRB.SelectedItems.Count = 0 Then Exit Sub

        For i As Integer = 0 To LstParaPRB.SelectedItems.Count - 1
            LstParaSelect.Items.Add(LstParaPRB.SelectedItems(i).Name)
        Next

        If LstParaSelect.Items.Count <> 0 Then
            CmdParaFamilyXMLToExcel.Visibility = Visibility.Visible
        Else
            CmdParaFamilyXMLToExcel.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub CmdParaSelectOnOff_Click(sender As Object, e As RoutedEventArgs) Handles CmdParaSelectOnOff.Click
        ' Only the first selected entry is removed per click.
        If LstParaSelect.SelectedItems.Count > 0 Then LstParaSelect.Items.Remove(LstParaSelect.SelectedItems(0))
        If LstParaSelect.Items.Count = 0 Then CmdParaFamilyXMLToExcel.Visibility = Visibility.Collapsed
    End Sub

    Private Sub CmdParaFamilyXMLToExcel_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles CmdParaFamilyXMLToExcel.PreviewMouseLeftButtonDown
        If LstParaSelect.Items.Count = 0 Then
            System.Windows.Forms.MessageBox.Show("no Family selected")
        Else

            ' bolParameterueberschreiben is not set on this path, so it keeps whatever value the
            ' Excel tab last gave it.
            intTranslationArt = 1   ' 0=Excel 1=Bibliothek

            strRFAName = ""
            DragDrop.DoDragDrop(Me, strRFAName, System.Windows.DragDropEffects.Copy)

            Dim DropProgramm As New LoadedTranslationDropHandler
            UIApplication.DoDragDrop(strRFAName, DropProgramm)

        End If

    End Sub

    Private Sub CmdExcelFolder_Click(sender As Object, e As RoutedEventArgs) Handles CmdExcelFolder.Click
        ' This picker fills TxtExcelFolder, which is separate from TxtEFExcelFolder used by the
        ' folder import.
        Dim dlg = New System.Windows.Forms.OpenFileDialog() With {.Filter = "Excel files (*.xlsx)|*.xlsx"}

        If dlg.ShowDialog() = Forms.DialogResult.OK Then
            TxtExcelFolder.Text = dlg.FileName
        End If

    End Sub
End Class
