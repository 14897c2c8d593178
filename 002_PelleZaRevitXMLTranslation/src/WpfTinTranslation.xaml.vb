' Lets a user collect XML files under a folder, pick some of them, and round-trip the name texts
' of their Family and Typ elements through an Excel sheet driven by late-bound COM automation.
' Searching fills CollectionPRB, which LstPRB shows. The selection buttons copy path strings from
' it into LstSelect, and the export button is visible only while LstSelect holds entries. Export
' writes one row block per selected file into four language columns, and import reads a sheet in
' that same layout back from row 3 into the files. Both Excel actions close the window when they
' finish.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Collections.ObjectModel


Public Class WpfTinTranslation
    ''' <summary>
    ''' InitializeComponent runs here rather than in a constructor, so the named controls are only
    ''' wired up once the window has loaded.
    ''' </summary>
    Private Sub WpfTinTranslation_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        InitializeComponent()
        ' Binding to the ObservableCollection means that clearing it or adding to it during a
        ' search refreshes LstPRB without any manual item handling.
        Me.LstPRB.ItemsSource = Me.CollectionPRB
        ' The export button starts hidden and is shown only by the selection handlers once
        ' LstSelect has at least one entry.
        Me.CmdFamilyXMLToExcel.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' The collection is created with the field, so CollectionPRB is never Nothing and the binding
    ''' in the Loaded handler always has a list to attach to.
    ''' </summary>
    Private _CollectionPRB As ObservableCollection(Of DataPRB) = New ObservableCollection(Of DataPRB)()
    Public ReadOnly Property CollectionPRB() As ObservableCollection(Of DataPRB)
        Get
            Return Me._CollectionPRB
        End Get
    End Property

    Private Sub CmdClose_Click(sender As Object, e As RoutedEventArgs) Handles CmdClose.Click
        Me.Close()
    End Sub

    Private Sub CmdStartFolder_Click(sender As Object, e As RoutedEventArgs) Handles CmdStartFolder.Click
        Dim floderBrowserDialog As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        floderBrowserDialog.SelectedPath = "C:\Users\Public\Documents\RALDERIO"

        If floderBrowserDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Me.TxtStartFolder.Text = floderBrowserDialog.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Both an empty path and a missing folder return silently before the wait cursor is set or the
    ''' list is cleared, so the previous results stay visible.
    ''' </summary>
    Private Sub CmdStartSearch_Click(sender As Object, e As RoutedEventArgs) Handles CmdStartSearch.Click
        If Me.TxtStartFolder.Text = "" Then Return
        If Not Directory.Exists(Me.TxtStartFolder.Text) Then Return
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Me.CollectionPRB.Clear()

        ' Any error during the search is shown; the list keeps whatever was added before
        ' it, and the cursor is reset below either way.
        Try
            Dim directoryInfo As DirectoryInfo = New DirectoryInfo(Me.TxtStartFolder.Text)

            If directoryInfo.Exists Then
                ' The "*.xml" pattern decides which files can appear in the list. Every match is
                ' later handled by the Excel actions as a Family/Typ file, whatever its content.
                Dim fileSearcher As FileSearcher = New FileSearcher("*.xml")
                fileSearcher.Search(Me.TxtStartFolder.Text, True)

                For Each item As FileInfo In fileSearcher.Matches
                    ' Only the full path is stored, and it is the value that every later step
                    ' passes along to identify the file.
                    Me.CollectionPRB.Add(New DataPRB() With {.Name = item.FullName})
                Next item
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' Each Name is added without checking what LstSelect already holds, so pressing this twice
    ''' lists every path twice and exports each of them twice.
    ''' </summary>
    Private Sub CmdSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles CmdSelectAll.Click
        If Me.LstPRB.Items.Count = 0 Then Return
        Dim zaehler As Integer

        For zaehler = 0 To Me.LstPRB.Items.Count - 1
            ' Items(zaehler) is typed Object, so .Name is resolved late-bound at run time against
            ' the DataPRB item.
            Me.LstSelect.Items.Add(Me.LstPRB.Items(zaehler).Name)
        Next

        If Me.LstSelect.Items.Count <> 0 Then
            Me.CmdFamilyXMLToExcel.Visibility = Visibility.Visible
        Else
            Me.CmdFamilyXMLToExcel.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Clearing the selection also hides the export button, keeping the rule that the button is
    ''' visible only when LstSelect is non-empty.
    ''' </summary>
    Private Sub CmdSelectAllOff_Click(sender As Object, e As RoutedEventArgs) Handles CmdSelectAllOff.Click
        Me.LstSelect.Items.Clear()
        Me.CmdFamilyXMLToExcel.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' This copies only the rows highlighted in LstPRB. Like Select All, it appends to LstSelect
    ''' without removing duplicates.
    ''' </summary>
    Private Sub CmdSelectOn_Click(sender As Object, e As RoutedEventArgs) Handles CmdSelectOn.Click
        If Me.LstPRB.SelectedItems.Count = 0 Then Return
        Dim zaehler As Integer

        For zaehler = 0 To Me.LstPRB.SelectedItems.Count - 1
            Me.LstSelect.Items.Add(Me.LstPRB.SelectedItems(zaehler).Name)
        Next

        If Me.LstSelect.Items.Count <> 0 Then
            Me.CmdFamilyXMLToExcel.Visibility = Visibility.Visible
        Else
            Me.CmdFamilyXMLToExcel.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Only the first selected entry is removed per click. Items.Remove takes out the first
    ''' matching string, so with duplicates it is the earliest copy that goes.
    ''' </summary>
    Private Sub CmdSelectOnOff_Click(sender As Object, e As RoutedEventArgs) Handles CmdSelectOnOff.Click
        If Me.LstSelect.SelectedItems.Count <= 0 Then Return
        Me.LstSelect.Items.Remove(Me.LstSelect.SelectedItems(0))
        If Me.LstSelect.Items.Count = 0 Then Me.CmdFamilyXMLToExcel.Visibility = Visibility.Collapsed
    End Sub


    ''' <summary>
    ''' The sheet layout written here is the one the import handler expects. Row 1 holds the headers
    ''' and row 2 stays empty. Each file then gets a Path Name row, a Family Name row, one Type Name
    ''' row per Typ, and one empty row.
    ''' </summary>
    Private Sub CmdFamilyXMLToExcel_Click(sender As Object, e As RoutedEventArgs) Handles CmdFamilyXMLToExcel.Click
        If Me.LstSelect.Items.Count = 0 Then
            System.Windows.Forms.MessageBox.Show("no Family selected")
            Return
        End If
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim xlApp As Object
        Dim xlBook As Object
        Dim xlSheet As Object
        ' _p counts files whose reading threw. Such a file keeps the rows written before the error
        ' and does not stop the rest of the export.
        Dim _p As Integer = 0
        Try
            xlApp = CreateObject("Excel.Application")
            xlBook = xlApp.Workbooks.Add
            xlSheet = xlBook.Worksheets(1)
            Dim _Zeile As Integer
            Dim _Spalte As Integer
            ' Excel is made visible before filling starts, so the user sees the rows appear and
            ' the workbook stays open afterwards.
            xlApp.Visible = True
            Dim _XMLDatei As System.Xml.XmlDocument = New System.Xml.XmlDocument
            Dim xN As XmlNode
            Dim xnList As XmlNodeList
            Dim i As Integer

            _Zeile = 1
            _Spalte = 1
            xlSheet.Cells(_Zeile, 1).Value = "Art"
            xlSheet.Cells(_Zeile, 2).Value = "Deutsch"
            xlSheet.Cells(_Zeile, 3).Value = "Francaise"
            xlSheet.Cells(_Zeile, 4).Value = "Italiano"
            xlSheet.Cells(_Zeile, 5).Value = "English"
            ' _Zeile becomes 2 here and the loop raises it again before writing, which leaves row
            ' 2 empty. For example, the first file's Path Name row lands on row 3.
            _Zeile = _Zeile + 1
            For Zaehler As Integer = 0 To Me.LstSelect.Items.Count - 1
                _Zeile = _Zeile + 1
                xlSheet.Cells(_Zeile, 1).Value = "Path Name"
                ' B:E is merged for the path, but the value sits in column 2, which is the cell
                ' the import handler reads the path from.
                xlSheet.Range(xlSheet.Cells(_Zeile, 2), xlSheet.Cells(_Zeile, 5)).Merge()
                xlSheet.Cells(_Zeile, 2).Value = Me.LstSelect.Items(Zaehler)
                _Zeile = _Zeile + 1
                Try
                    _XMLDatei.Load(Me.LstSelect.Items(Zaehler))
                    xN = _XMLDatei.DocumentElement
                    ' SelectNodes("Family") matches only direct children of the root element that
                    ' are named Family.
                    xnList = xN.SelectNodes("Family")

                    ' With no Family element, the file name without its extension stands in as the
                    ' Family name in the German column.
                    If xnList.Count = 0 Then
                        xlSheet.Cells(_Zeile, 1).Value = "Family Name"
                        xlSheet.Cells(_Zeile, 2).Value = System.IO.Path.GetFileNameWithoutExtension(Me.LstSelect.Items(Zaehler))
                    Else
                        ' Every Family node writes to the same row because _Zeile is not advanced
                        ' in this loop, so only the last one's values remain.
                        For i = 0 To xnList.Count - 1
                            ' The four columns are filled from child positions 0 to 3, not from
                            ' element names. This assumes the German, French, Italian and English
                            ' texts appear in that order.
                            If xnList(i).ChildNodes.Count > 3 Then
                                xlSheet.Cells(_Zeile, 1).Value = "Family Name"
                                xlSheet.Cells(_Zeile, 2).Value = xnList(i).ChildNodes(0).InnerText.Trim
                                xlSheet.Cells(_Zeile, 3).Value = xnList(i).ChildNodes(1).InnerText.Trim
                                xlSheet.Cells(_Zeile, 4).Value = xnList(i).ChildNodes(2).InnerText.Trim
                                xlSheet.Cells(_Zeile, 5).Value = xnList(i).ChildNodes(3).InnerText.Trim
                            Else
                                xlSheet.Cells(_Zeile, 1).Value = "Family Name"
                                xlSheet.Cells(_Zeile, 2).Value = System.IO.Path.GetFileNameWithoutExtension(Me.LstSelect.Items(Zaehler))
                            End If
                        Next
                    End If

                    _XMLDatei.Load(Me.LstSelect.Items(Zaehler))
                    xN = _XMLDatei.DocumentElement
                    ' Typ nodes are read after the Family row, and each one advances _Zeile first,
                    ' so a file with two Typ nodes fills rows 5 and 6 after a Family row on row 4.
                    xnList = xN.SelectNodes("Typ")

                    If xnList.Count > 0 Then
                        For i = 0 To xnList.Count - 1
                            _Zeile = _Zeile + 1
                            If xnList(i).ChildNodes.Count > 3 Then
                                xlSheet.Cells(_Zeile, 1).Value = "Type Name"
                                xlSheet.Cells(_Zeile, 2).Value = xnList(i).ChildNodes(0).InnerText.Trim
                                xlSheet.Cells(_Zeile, 3).Value = xnList(i).ChildNodes(1).InnerText.Trim
                                xlSheet.Cells(_Zeile, 4).Value = xnList(i).ChildNodes(2).InnerText.Trim
                                xlSheet.Cells(_Zeile, 5).Value = xnList(i).ChildNodes(3).InnerText.Trim
                            Else
                                xlSheet.Cells(_Zeile, 1).Value = "Type Name"
                                ' With three or fewer children only the first child's text is
                                ' exported, so columns 3 to 5 stay empty for that type.
                                xlSheet.Cells(_Zeile, 2).Value = xnList(i).ChildNodes(0).InnerText.Trim
                            End If
                        Next
                    End If
                Catch
                    ' The exception is swallowed on purpose and only counted, so the message after
                    ' the loop reports how many files failed instead of stopping at the first bad
                    ' file.
                    _p = _p + 1
                End Try
                ' This empty separator row matters to the import, where an empty first column
                ' resets the current file. In the example above the separator is row 7 and the
                ' next file's Path Name row is row 8.
                _Zeile = _Zeile + 1
            Next
            If _p > 0 Then MsgBox(_p & " file(s) could not be read completely.")

            ' _Zeile now points at the last separator row, so the column colours cover every
            ' written row plus one empty row.
            xlSheet.Range(xlSheet.Cells(1, 1), xlSheet.Cells(1, 5)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Yellow)
            xlSheet.Range(xlSheet.Cells(2, 1), xlSheet.Cells(_Zeile, 1)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Yellow)
            xlSheet.Range(xlSheet.Cells(2, 2), xlSheet.Cells(_Zeile, 2)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightBlue)
            xlSheet.Range(xlSheet.Cells(2, 3), xlSheet.Cells(_Zeile, 3)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightGreen)
            xlSheet.Range(xlSheet.Cells(2, 4), xlSheet.Cells(_Zeile, 4)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightGoldenrodYellow)
            xlSheet.Range(xlSheet.Cells(2, 5), xlSheet.Cells(_Zeile, 5)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightSalmon)

            ' UserControl hands the Excel instance to the user, so it is not closed when the
            ' references are dropped below.
            xlApp.UserControl = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        xlApp = Nothing
        xlSheet = Nothing
        xlBook = Nothing
        ' The window closes even after an error, so the selection is lost and the user starts
        ' again.
        Me.Close()
    End Sub

    Private Sub CmdExcelFolder_Click(sender As Object, e As RoutedEventArgs) Handles CmdExcelFolder.Click
        Dim _OpenFileDialog As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        _OpenFileDialog.Filter = "Excel files (*.xlsx)|*.xlsx"
        If _OpenFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Me.TxtExcelFolder.Text = _OpenFileDialog.FileName
        End If
    End Sub

    ''' <summary>
    ''' Reads a sheet in the export layout and writes its texts back into the listed XML files.
    ''' Family values go through ClsXML, and the Typ elements of each file are replaced by the
    ''' sheet's Type rows.
    ''' </summary>
    Private Sub CmdFamilyXMLFromExcel_Click(sender As Object, e As RoutedEventArgs) Handles CmdFamilyXMLFromExcel.Click
        If Me.TxtExcelFolder.Text = "" Then Return
        If Not System.IO.File.Exists(Me.TxtExcelFolder.Text) Then Return
        Dim xlApp As Object
        Dim xlBook As Object
        Dim xlSheet As Object
        Dim xlUsedRange As Object
        Dim _tabelleninhalt(,) As Object = Nothing
        Dim _Zaehler As Integer
        Dim _XMLFile As String = ""
        Dim _Family As Boolean = False
        Dim _Typ As Boolean = False

        Dim _XMLDatei As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xN As XmlNode
        Dim xnList As XmlNodeList
        Dim xNL As XmlNode
        Dim _ClsXML As ClsXML = New ClsXML
        xlApp = CreateObject("Excel.Application")
        Try
            xlBook = xlApp.Workbooks.Open(Me.TxtExcelFolder.Text)
            xlSheet = xlBook.Worksheets(1)
            xlUsedRange = xlSheet.UsedRange
            ' UsedRange.Value gives a two-dimensional Object array indexed from 1, with empty
            ' cells as Nothing. Its rows line up with sheet rows only while the used range starts
            ' at row 1, which the header row ensures.
            _tabelleninhalt = xlUsedRange.Value
            xlApp.Visible = True

            If Not _tabelleninhalt Is Nothing Then
                ' Starting at 3 skips the header row and the empty row 2 of the export layout.
                For _Zaehler = 3 To _tabelleninhalt.GetUpperBound(0)
                    Select Case _tabelleninhalt(_Zaehler, 1)
                        ' An empty column-1 cell ends the current block. _Typ is reset here and
                        ' by each Path Name row, so each file's first Type row clears its Typ nodes.
                        Case Nothing
                            _XMLFile = ""
                            _Family = False
                            _Typ = False
                        ' A Path Name row with an empty path cell is ignored, and _XMLFile keeps
                        ' its previous value.
                        Case "Path Name"
                            If _tabelleninhalt(_Zaehler, 2) Is Nothing Then
                            Else
                                _XMLFile = _tabelleninhalt(_Zaehler, 2)
                                _Typ = False
                                ' _Family only becomes True when the file exists, and nothing on
                                ' this row sets it back to False. The empty row before each block
                                ' is what clears it.
                                If System.IO.File.Exists(_XMLFile) Then
                                    _Family = True
                                End If
                            End If
                        ' Family values are written only when the current block's file was found.
                        ' Each empty cell becomes "" first so that ToString cannot fail on
                        ' Nothing.
                        Case "Family Name"
                            If _Family = True Then
                                If _tabelleninhalt(_Zaehler, 2) Is Nothing Then
                                    _tabelleninhalt(_Zaehler, 2) = ""
                                End If
                                ' The four calls pass the file path, "tinprb1", "Family" and one
                                ' of Name to Name3, with the column 2 to 5 text in that order.
                                _ClsXML.FunXMLWertSchreiben(_XMLFile, "tinprb1", "Family", "Name", _tabelleninhalt(_Zaehler, 2).ToString)

                                If _tabelleninhalt(_Zaehler, 3) Is Nothing Then
                                    _tabelleninhalt(_Zaehler, 3) = ""
                                End If
                                _ClsXML.FunXMLWertSchreiben(_XMLFile, "tinprb1", "Family", "Name1", _tabelleninhalt(_Zaehler, 3).ToString)

                                If _tabelleninhalt(_Zaehler, 4) Is Nothing Then
                                    _tabelleninhalt(_Zaehler, 4) = ""
                                End If
                                _ClsXML.FunXMLWertSchreiben(_XMLFile, "tinprb1", "Family", "Name2", _tabelleninhalt(_Zaehler, 4).ToString)

                                If _tabelleninhalt(_Zaehler, 5) Is Nothing Then
                                    _tabelleninhalt(_Zaehler, 5) = ""
                                End If
                                _ClsXML.FunXMLWertSchreiben(_XMLFile, "tinprb1", "Family", "Name3", _tabelleninhalt(_Zaehler, 5).ToString)

                            End If
                        ' Type rows rebuild the file's Typ elements. The first Type row of a block
                        ' removes all existing ones, and each row then appends one new Typ, so the
                        ' file ends up holding exactly the sheet's types in sheet order.
                        Case "Type Name"
                            If _Family = True Then
                                Dim _i As Integer
                                If _Typ = False Then
                                    _Typ = True
                                    _XMLDatei.Load(_XMLFile)
                                    xN = _XMLDatei.DocumentElement
                                    xnList = xN.SelectNodes("Typ")
                                    If Not xnList.Count = 0 Then
                                        For _i = 0 To xnList.Count - 1
                                            ' The file is saved after every single removal, not
                                            ' once at the end.
                                            xnList(_i).ParentNode.RemoveChild(xnList(_i))
                                            _XMLDatei.Save(_XMLFile)
                                        Next
                                    End If
                                End If
                                ' The file is reloaded from disk for each Type row and saved at
                                ' its end, so each row's Typ is persisted before the next row is
                                ' processed.
                                _XMLDatei.Load(_XMLFile)
                                xN = _XMLDatei.DocumentElement
                                xNL = _XMLDatei.CreateElement("Typ")

                                xN.AppendChild(xNL)

                                ' Append child nodes:
                                Dim xE1 As XmlNode

                                ' The child elements are created in the order Name, Name1, Name2,
                                ' Name3, which matches the positional reading of ChildNodes 0 to 3
                                ' done by the export.
                                xE1 = xNL.AppendChild(_XMLDatei.CreateElement("Name"))
                                If _tabelleninhalt(_Zaehler, 2) Is Nothing Then
                                    _tabelleninhalt(_Zaehler, 2) = ""
                                End If
                                xE1.InnerText = _tabelleninhalt(_Zaehler, 2).ToString
                                xE1 = Nothing

                                xE1 = xNL.AppendChild(_XMLDatei.CreateElement("Name1"))
                                If _tabelleninhalt(_Zaehler, 3) Is Nothing Then
                                    _tabelleninhalt(_Zaehler, 3) = ""
                                End If
                                xE1.InnerText = _tabelleninhalt(_Zaehler, 3).ToString
                                xE1 = Nothing

                                xE1 = xNL.AppendChild(_XMLDatei.CreateElement("Name2"))
                                If _tabelleninhalt(_Zaehler, 4) Is Nothing Then
                                    _tabelleninhalt(_Zaehler, 4) = ""
                                End If
                                xE1.InnerText = _tabelleninhalt(_Zaehler, 4).ToString
                                xE1 = Nothing

                                xE1 = xNL.AppendChild(_XMLDatei.CreateElement("Name3"))
                                If _tabelleninhalt(_Zaehler, 5) Is Nothing Then
                                    _tabelleninhalt(_Zaehler, 5) = ""
                                End If
                                xE1.InnerText = _tabelleninhalt(_Zaehler, 5).ToString
                                xE1 = Nothing
                                _XMLDatei.Save(_XMLFile)
                            End If

                    End Select
                Next
            End If

            ' Workbooks are closed and Excel is quit here, unlike in the export, because this
            ' handler only reads from the sheet.
            xlApp.UserControl = True
            xlApp.Workbooks.Close()
            xlApp.Quit()
            ReleaseObject(xlSheet)
            ReleaseObject(xlBook)
            ReleaseObject(xlApp)

        Catch ex As Exception
            MsgBox(ex.Message)
            xlApp.Workbooks.Close()
            xlApp.Quit()
            ReleaseObject(xlApp)
        End Try

        xlSheet = Nothing
        xlBook = Nothing
        xlApp = Nothing
        Me.Close()
    End Sub


    ''' <summary>
    ''' Calls ReleaseComObject until the reference count reaches zero, then forces a garbage
    ''' collection so the RCW is freed and Excel can end its process.
    ''' </summary>
    Private Sub ReleaseObject(obj As Object)
        Try
            Dim intRel As Integer = 0
            Do
                intRel = System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            Loop While intRel > 0
        Catch ex As Exception
            ' If releasing fails, the error is only shown, and the Finally block still runs
            ' GC.Collect.
            MsgBox("Error releasing object" + ex.ToString())
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub
End Class
