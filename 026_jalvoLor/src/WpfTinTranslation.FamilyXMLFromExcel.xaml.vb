' Imports a worksheet into per-family XML files through Excel automation. The click handler reads
' the used range of the first worksheet into an array and walks it row by row. Column 1 holds a
' keyword: a Path Name row selects, and if needed creates, the XML file that the following Family
' Name, Type Name and Parameter rows update, and an empty keyword ends that block. Each row step
' loads the file from disk, edits it and saves it, so the file itself carries state from row to
' row. Checkbox handlers pair each delete option with its column checkboxes, and ReleaseObject
' frees the COM objects when the import ends.
Imports System.IO
Imports System.Windows
Imports System.Xml

Partial Public Class WpfTinTranslation
    Inherits System.Windows.Window

    ''' <summary>
    ''' Runs the whole import on the UI thread, so the window does not respond until every row has
    ''' been processed and Excel has been shut down.
    ''' </summary>
    Private Sub CmdFamilyXMLFromExcel_Click(sender As Object, e As RoutedEventArgs) Handles CmdFamilyXMLFromExcel.Click
        ' The text box is treated as the path of a workbook file, not a folder. An empty or
        ' missing path returns silently, before Excel is started.
        If TxtExcelFolder.Text = "" Then Exit Sub
        If Not File.Exists(TxtExcelFolder.Text) Then Exit Sub

        LblFamilyfromExcelError.Text = "Import gestartet"

        ' Late-bound Object variables let the Excel members be called without a compile-time
        ' interop reference. The Finally block tests the workbook and worksheet for Nothing before
        ' releasing them, since the Open call may fail.
        Dim xlApp As Object
        Dim xlWorkBook As Object = Nothing
        Dim xlWorkSheet As Object = Nothing
        Dim xlUsedRange As Object
        Dim xlaryContent(,) As Object = Nothing

        ' Per-block state shared by all rows until the next Path Name or empty row: xlpath is the
        ' target XML file, bDatei allows rows to write to it, and bTyp marks that the block's
        ' first Type Name row has been handled.
        Dim xlpath As String = ""
        Dim bDatei As Boolean = False
        Dim bTyp As Boolean = False

        Dim xmlDocFamily As New XmlDocument
        Dim xmlRoot As XmlNode
        Dim xmlList As XmlNodeList
        Dim xmlNode As XmlNode
        ' htmXML is used only by the Family Name rows; Type Name and Parameter rows edit
        ' xmlDocFamily directly.
        Dim htmXML As New clsXML

        'Öffnen
        xlApp = CreateObject("Excel.Application")

        ' Stays True unless the Catch runs, and decides whether the success text is shown after
        ' cleanup.
        Dim bErfolg As Boolean = True
        Try
            xlWorkBook = xlApp.Workbooks.Open(TxtExcelFolder.Text)
            xlWorkSheet = xlWorkBook.Worksheets(1)
            xlUsedRange = xlWorkSheet.UsedRange
            ' For a multi-cell range, Value returns a two-dimensional array indexed (row, column)
            ' starting at 1, so xlaryContent(xI, 1) is the keyword cell of that row.
            xlaryContent = xlUsedRange.Value
            ' Shows the Excel window while the rows are being processed.
            xlApp.Visible = True

            Dim xI As Integer
            Dim xName As Object
            If Not xlaryContent Is Nothing Then
                ' Starts at index 3, so the first two rows of the used range are never read,
                ' whatever they contain.
                For xI = 3 To xlaryContent.GetUpperBound(0)
                    xName = xlaryContent(xI, 1)
                    ' An empty keyword cell closes the block. With bDatei False, later Family,
                    ' Type and Parameter rows are ignored until another Path Name row names a
                    ' file.
                    If xName = Nothing Then
                        xlpath = ""
                        bDatei = False
                        bTyp = False
                    ElseIf xName = "Path Name" Then
                        ' A Path Name row with an empty column 2 changes nothing, so xlpath,
                        ' bDatei and bTyp keep their values from the previous block.
                        If Not xlaryContent(xI, 2) Is Nothing Then
                            ' A fresh document for each block. When the file already exists it is
                            ' not loaded here, because every later step calls Load(xlpath) before
                            ' it reads or edits.
                            xmlDocFamily = New System.Xml.XmlDocument
                            xlpath = xlaryContent(xI, 2)
                            bTyp = False

                            If File.Exists(xlpath) Then
                                bDatei = True
                            Else
                                ' Creates a skeleton file with a tinRevit root and one Family
                                ' element. Name holds the file name without its extension, so
                                ' "Door.xml" gives "Door", and Name1 to Name3 are left empty.
                                Dim xmlDeclaration As System.Xml.XmlDeclaration = xmlDocFamily.CreateXmlDeclaration("1.0", "utf-8", "yes")
                                xmlDocFamily.PrependChild(xmlDeclaration)
                                xmlRoot = xmlDocFamily.CreateElement("tinRevit")
                                xmlDocFamily.AppendChild(xmlRoot)
                                xmlNode = xmlDocFamily.CreateElement("Family")
                                Dim newNode As XmlNode
                                newNode = xmlNode.AppendChild(xmlDocFamily.CreateElement("Name"))
                                newNode.InnerText = Path.GetFileNameWithoutExtension(xlpath)
                                newNode = Nothing
                                xmlNode.AppendChild(xmlDocFamily.CreateElement("Name1"))
                                xmlNode.AppendChild(xmlDocFamily.CreateElement("Name2"))
                                xmlNode.AppendChild(xmlDocFamily.CreateElement("Name3"))
                                xmlRoot.AppendChild(xmlNode)
                                ' Saving before any row edits gives the Load calls in the later
                                ' branches a file to read.
                                xmlDocFamily.Save(xlpath)

                                bDatei = True
                            End If

                            ' Runs once per block, before its Type and Parameter rows. It removes
                            ' Parameter elements at root level and inside every Typ, so the rows
                            ' that follow rebuild the parameter list instead of merging into it.
                            If chkImportExcelParameterDel.IsChecked Then
                                xmlDocFamily.Load(xlpath)
                                xmlRoot = xmlDocFamily.DocumentElement
                                xmlList = xmlRoot.SelectNodes("Parameter")
                                For Each xmlNodeParam As XmlNode In xmlList
                                    xmlRoot.RemoveChild(xmlNodeParam)
                                Next
                                xmlList = xmlRoot.SelectNodes("Typ")
                                For Each xmlNodeTyp As XmlNode In xmlList
                                    Dim xmlListParameter As XmlNodeList
                                    xmlListParameter = xmlNodeTyp.SelectNodes("Parameter")
                                    For Each xmlNodeParam As XmlNode In xmlListParameter
                                        xmlNodeTyp.RemoveChild(xmlNodeParam)
                                    Next
                                Next
                                xmlDocFamily.Save(xlpath)
                            End If
                        End If
                    ElseIf xName = "Family Name" Then
                        ' Each checked option writes one column under Family: column 2 to Name,
                        ' and columns 3 to 5 to Name1 to Name3. Unchecked options leave those
                        ' elements unchanged.
                        If bDatei Then
                            If chkImportExcelFamName.IsChecked Then
                                ' An empty cell is replaced by "" in the array itself, so any
                                ' later read of the same cell also gets a string.
                                If xlaryContent(xI, 2) Is Nothing Then xlaryContent(xI, 2) = ""
                                htmXML.funXMLWertSchreiben(xlpath, "Family", "Name", xlaryContent(xI, 2).ToString)
                            End If

                            If chkImportExcelFamName1.IsChecked Then
                                If xlaryContent(xI, 3) Is Nothing Then xlaryContent(xI, 3) = ""
                                htmXML.funXMLWertSchreiben(xlpath, "Family", "Name1", xlaryContent(xI, 3).ToString)
                            End If

                            If chkImportExcelFamName2.IsChecked Then
                                If xlaryContent(xI, 4) Is Nothing Then xlaryContent(xI, 4) = ""
                                htmXML.funXMLWertSchreiben(xlpath, "Family", "Name2", xlaryContent(xI, 4).ToString)
                            End If

                            If chkImportExcelFamName3.IsChecked Then
                                If xlaryContent(xI, 5) Is Nothing Then xlaryContent(xI, 5) = ""
                                htmXML.funXMLWertSchreiben(xlpath, "Family", "Name3", xlaryContent(xI, 5).ToString)
                            End If
                        End If
                    ElseIf xName = "Type Name" Then
                        ' Rows after an empty keyword or a Path Name row with no file are skipped,
                        ' because bDatei is False.
                        If bDatei Then
                            ' bTyp clears the existing Typ elements only on the first Type Name
                            ' row of a block, so the Typ elements appended by later rows survive.
                            ' An empty column 1 cell or a Path Name row resets it.
                            If bTyp = False Then
                                bTyp = True
                                ' With the Typ delete option set, all existing Typ elements are
                                ' removed before the block's first type row is written. The file
                                ' is saved after each removal.
                                If chkImportExcelTypDel.IsChecked Then
                                    xmlDocFamily.Load(xlpath)
                                    xmlRoot = xmlDocFamily.DocumentElement
                                    xmlList = xmlRoot.SelectNodes("Typ")
                                    If xmlList.Count <> 0 Then
                                        For i = 0 To xmlList.Count - 1
                                            xmlList(i).ParentNode.RemoveChild(xmlList(i))
                                            xmlDocFamily.Save(xlpath)
                                        Next
                                    End If
                                End If
                            End If

                            ' Delete mode rebuilds types from the sheet. Each Type Name row
                            ' appends a new Typ without checking for duplicates. For example, a
                            ' block with three Type Name rows ends with exactly three Typ
                            ' elements.
                            If chkImportExcelTypDel.IsChecked Then
                                xmlDocFamily.Load(xlpath)
                                xmlRoot = xmlDocFamily.DocumentElement
                                ' Child order is ID, Name, Name1, Name2, Name3. In this mode all
                                ' five are written from columns 6, 2, 3, 4 and 5, whatever the
                                ' name checkboxes say.
                                xmlNode = xmlDocFamily.CreateElement("Typ")
                                Dim newNode As XmlNode
                                xmlRoot.AppendChild(xmlNode)
                                newNode = xmlNode.AppendChild(xmlDocFamily.CreateElement("ID"))
                                If xlaryContent(xI, 6) Is Nothing Then xlaryContent(xI, 6) = ""
                                newNode.InnerText = xlaryContent(xI, 6).ToString
                                newNode = Nothing
                                newNode = xmlNode.AppendChild(xmlDocFamily.CreateElement("Name"))
                                If xlaryContent(xI, 2) Is Nothing Then xlaryContent(xI, 2) = ""
                                newNode.InnerText = xlaryContent(xI, 2).ToString
                                newNode = Nothing
                                newNode = xmlNode.AppendChild(xmlDocFamily.CreateElement("Name1"))
                                If xlaryContent(xI, 3) Is Nothing Then xlaryContent(xI, 3) = ""
                                newNode.InnerText = xlaryContent(xI, 3).ToString
                                newNode = Nothing
                                newNode = xmlNode.AppendChild(xmlDocFamily.CreateElement("Name2"))
                                If xlaryContent(xI, 4) Is Nothing Then xlaryContent(xI, 4) = ""
                                newNode.InnerText = xlaryContent(xI, 4).ToString
                                newNode = Nothing
                                newNode = xmlNode.AppendChild(xmlDocFamily.CreateElement("Name3"))
                                If xlaryContent(xI, 5) Is Nothing Then xlaryContent(xI, 5) = ""
                                newNode.InnerText = xlaryContent(xI, 5).ToString
                                newNode = Nothing

                                xmlDocFamily.Save(xlpath)
                            Else
                                ' Update mode changes existing Typ elements in place, matched by
                                ' ID, and writes only the columns whose checkbox is set.
                                xmlDocFamily.Load(xlpath)
                                xmlRoot = xmlDocFamily.DocumentElement
                                xmlList = xmlRoot.SelectNodes("Typ")
                                If xmlList.Count <> 0 Then
                                    For i = 0 To xmlList.Count - 1
                                        If xlaryContent(xI, 2) Is Nothing Then xlaryContent(xI, 2) = ""
                                        If xlaryContent(xI, 6) Is Nothing Then xlaryContent(xI, 6) = ""
                                        ' A Typ without an ID gets one copied from its Name, and
                                        ' the file is saved. For such a Typ, the comparison below
                                        ' then tests column 6 against that Name text.
                                        If xmlList.Item(i).Item("ID") Is Nothing Then
                                            xmlList.Item(i).AppendChild(xmlDocFamily.CreateElement("ID"))
                                            xmlList.Item(i).Item("ID").InnerText = xmlList.Item(i).Item("Name").InnerText
                                            xmlDocFamily.Save(xlpath)
                                        End If

                                        ' A row whose column 6 matches no ID is skipped; no Typ is
                                        ' created on this path. An empty column 6 reads as an empty
                                        ' ID, as delete mode writes it.
                                        If xmlList.Item(i).Item("ID").InnerText = xlaryContent(xI, 6).ToString Then
                                            ' Missing Name elements are added to a matched Typ
                                            ' even when their checkbox is off, so every matched
                                            ' Typ ends with all four name elements.
                                            If xmlList.Item(i).Item("Name") Is Nothing Then xmlList.Item(i).AppendChild(xmlDocFamily.CreateElement("Name"))
                                            If chkImportExcelTypName.IsChecked Then
                                                If xlaryContent(xI, 2) Is Nothing Then xlaryContent(xI, 2) = ""
                                                xmlList.Item(i).Item("Name").InnerText = xlaryContent(xI, 2).ToString
                                            End If

                                            If xmlList.Item(i).Item("Name1") Is Nothing Then xmlList.Item(i).AppendChild(xmlDocFamily.CreateElement("Name1"))
                                            If chkImportExcelTypName1.IsChecked Then
                                                If xlaryContent(xI, 3) Is Nothing Then xlaryContent(xI, 3) = ""
                                                xmlList.Item(i).Item("Name1").InnerText = xlaryContent(xI, 3).ToString
                                            End If

                                            If xmlList.Item(i).Item("Name2") Is Nothing Then xmlList.Item(i).AppendChild(xmlDocFamily.CreateElement("Name2"))
                                            If chkImportExcelTypName2.IsChecked Then
                                                If xlaryContent(xI, 4) Is Nothing Then xlaryContent(xI, 4) = ""
                                                xmlList.Item(i).Item("Name2").InnerText = xlaryContent(xI, 4).ToString
                                            End If


                                            If xmlList.Item(i).Item("Name3") Is Nothing Then xmlList.Item(i).AppendChild(xmlDocFamily.CreateElement("Name3"))
                                            If chkImportExcelTypName3.IsChecked Then
                                                If xlaryContent(xI, 5) Is Nothing Then xlaryContent(xI, 5) = ""
                                                xmlList.Item(i).Item("Name3").InnerText = xlaryContent(xI, 5).ToString
                                            End If

                                            xmlDocFamily.Save(xlpath)
                                        End If
                                    Next
                                End If

                            End If

                        End If
                    Else
                        ' Rows with any other keyword are only acted on inside a block that has a
                        ' file. Keywords that do not start with "Parameter " load the file and
                        ' leave it unchanged.
                        If bDatei = True Then
                            xmlDocFamily.Load(xlpath)
                            If xlaryContent(xI, 1).ToString.StartsWith("Parameter ") Then
                                xmlRoot = xmlDocFamily.DocumentElement
                                ' If column 7 is empty, the Typ search is skipped and the
                                ' parameter is handled at root level.
                                If Not xlaryContent(xI, 7) Is Nothing Then
                                    Dim xmlNodeTyp As XmlNode
                                    xmlList = xmlRoot.SelectNodes("Typ")
                                    For Each xmlNodeTyp In xmlList
                                        ' Column 7 holds the Typ's Name, as the export writes it, and
                                        ' is compared with the Name of each Typ, or with its first
                                        ' child if it has no Name. With no
                                        ' match, xmlRoot stays the document root and the parameter
                                        ' is kept at family level.
                                        If If(xmlNodeTyp.Item("Name"), xmlNodeTyp.ChildNodes.Item(0)).InnerText = xlaryContent(xI, 7) Then
                                            xmlRoot = xmlNodeTyp
                                            Exit For
                                        End If
                                    Next
                                End If
                                Dim xmlListParameter As XmlNodeList
                                Dim xmlNodeParameter As XmlNode
                                ' Searches only direct Parameter children of the chosen parent,
                                ' either the root or one Typ. The same Guid can therefore appear
                                ' once at family level and once in each Typ.
                                xmlListParameter = xmlRoot.SelectNodes("Parameter")
                                xmlNodeParameter = Nothing
                                For Each xmlNodeFound As XmlNode In xmlListParameter
                                    ' An existing parameter is recognised by the text of its first
                                    ' child, the Guid written from column 6 when the parameter was
                                    ' created.
                                    If xmlNodeFound.ChildNodes.Item(0).InnerText = xlaryContent(xI, 6) Then
                                        xmlNodeParameter = xmlNodeFound
                                        Exit For
                                    End If
                                Next
                                If xmlNodeParameter Is Nothing Then
                                    ' A new parameter gets six children in a fixed order: Guid,
                                    ' Name, Value, Value1, Value2, Value3. The ChildNodes indexes
                                    ' below depend on that order.
                                    xmlNodeParameter = xmlDocFamily.CreateElement("Parameter")
                                    Dim newNode As XmlNode
                                    newNode = xmlNodeParameter.AppendChild(xmlDocFamily.CreateElement("Guid"))
                                    newNode.InnerText = xlaryContent(xI, 6)
                                    newNode = Nothing
                                    xmlNodeParameter.AppendChild(xmlDocFamily.CreateElement("Name"))
                                    xmlNodeParameter.AppendChild(xmlDocFamily.CreateElement("Value"))
                                    xmlNodeParameter.AppendChild(xmlDocFamily.CreateElement("Value1"))
                                    xmlNodeParameter.AppendChild(xmlDocFamily.CreateElement("Value2"))
                                    xmlNodeParameter.AppendChild(xmlDocFamily.CreateElement("Value3"))
                                    xmlRoot.AppendChild(xmlNodeParameter)
                                End If
                                ' The parameter name is the keyword minus its prefix; for example,
                                ' "Parameter Width" stores "Width" in child 1. This is written on
                                ' every matching row.
                                xmlNodeParameter.ChildNodes.Item(1).InnerText = xlaryContent(xI, 1).ToString.Substring("Parameter ".Length)

                                ' A disabled checkbox counts as checked. While the parameter
                                ' delete option is set, its handler disables these boxes, so
                                ' columns 2 to 5 are all written to Value to Value3.
                                If If(chkImportExcelParameterName.IsEnabled, chkImportExcelParameterName.IsChecked, True) Then
                                    If xlaryContent(xI, 2) Is Nothing Then xlaryContent(xI, 2) = ""
                                    xmlNodeParameter.ChildNodes.Item(2).InnerText = xlaryContent(xI, 2).ToString
                                End If
                                If If(chkImportExcelParameterName1.IsEnabled, chkImportExcelParameterName1.IsChecked, True) Then
                                    If xlaryContent(xI, 3) Is Nothing Then xlaryContent(xI, 3) = ""
                                    xmlNodeParameter.ChildNodes.Item(3).InnerText = xlaryContent(xI, 3).ToString
                                End If
                                If If(chkImportExcelParameterName2.IsEnabled, chkImportExcelParameterName2.IsChecked, True) Then
                                    If xlaryContent(xI, 4) Is Nothing Then xlaryContent(xI, 4) = ""
                                    xmlNodeParameter.ChildNodes.Item(4).InnerText = xlaryContent(xI, 4).ToString
                                End If
                                If If(chkImportExcelParameterName3.IsEnabled, chkImportExcelParameterName3.IsChecked, True) Then
                                    If xlaryContent(xI, 5) Is Nothing Then xlaryContent(xI, 5) = ""
                                    xmlNodeParameter.ChildNodes.Item(5).InnerText = xlaryContent(xI, 5).ToString
                                End If
                                xmlDocFamily.Save(xlpath)
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' An exception from any row stops the remaining rows. Rows already processed stay
            ' written, because each step saved its file.
            bErfolg = False
            LblFamilyfromExcelError.Text = "Import fehlgeschlagen"
            MsgBox(ex.Message)
        Finally
            ' Runs whether or not an exception occurred. The sheet, workbook and application
            ' are released in that order.
            xlApp.UserControl = True
            xlApp.Workbooks.Close()
            xlApp.Quit()
            If xlWorkSheet IsNot Nothing Then ReleaseObject(xlWorkSheet)
            If xlWorkBook IsNot Nothing Then ReleaseObject(xlWorkBook)
            ' The application is released last, after the worksheet and workbook objects obtained
            ' through it.
            ReleaseObject(xlApp)
        End Try

        ' Clears the local references after release so these variables no longer point to the
        ' released COM objects.
        xlWorkSheet = Nothing
        xlWorkBook = Nothing
        xlApp = Nothing

        ' On failure the label keeps the failure text set in the Catch block.
        If bErfolg Then LblFamilyfromExcelError.Text = "Erfolgreich abgeschlossen"
    End Sub

    ''' <summary>
    ''' Releases a COM wrapper completely by calling ReleaseComObject until its reference count
    ''' reaches zero.
    ''' </summary>
    Private Sub ReleaseObject(obj As Object)
        Dim i As Integer
        Try
            Do
                ' ReleaseComObject returns the remaining count, so the loop ends when the count is
                ' 0 or lower.
                i = System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            Loop While (i > 0)
        Catch ex As Exception
            ' A failed release is reported in a message box and is not passed to the caller.
            MsgBox("Error releasing object" & ex.ToString)
            obj = Nothing
        Finally
            ' Runs whether or not the release succeeded, to collect the managed wrappers right
            ' away.
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Type delete mode writes every name column from the sheet, so Name1 to Name3 are cleared and
    ''' disabled. The Name checkbox is left unchanged.
    ''' </summary>
    Private Sub chkImportExcelTypDel_Checked(sender As Object, e As RoutedEventArgs) Handles chkImportExcelTypDel.Checked
        chkImportExcelTypName1.IsChecked = False
        chkImportExcelTypName2.IsChecked = False
        chkImportExcelTypName3.IsChecked = False
        chkImportExcelTypName1.IsEnabled = False
        chkImportExcelTypName2.IsEnabled = False
        chkImportExcelTypName3.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Unchecking the delete option re-enables the boxes but does not restore their earlier checked
    ''' state.
    ''' </summary>
    Private Sub chkImportExcelTypDel_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkImportExcelTypDel.Unchecked
        chkImportExcelTypName1.IsEnabled = True
        chkImportExcelTypName2.IsEnabled = True
        chkImportExcelTypName3.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Parameter delete mode clears and disables all four parameter column boxes. The import reads
    ''' a disabled box as checked, so every column is still written.
    ''' </summary>
    Private Sub ChkImportExcelParameterDel_Checked(sender As Object, e As RoutedEventArgs) Handles chkImportExcelParameterDel.Checked
        chkImportExcelParameterName.IsChecked = False
        chkImportExcelParameterName1.IsChecked = False
        chkImportExcelParameterName2.IsChecked = False
        chkImportExcelParameterName3.IsChecked = False
        chkImportExcelParameterName.IsEnabled = False
        chkImportExcelParameterName1.IsEnabled = False
        chkImportExcelParameterName2.IsEnabled = False
        chkImportExcelParameterName3.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Re-enabled boxes stay unchecked, so no parameter value columns are imported until the user
    ''' checks some.
    ''' </summary>
    Private Sub ChkImportExcelParameterDel_UnChecked(sender As Object, e As RoutedEventArgs) Handles chkImportExcelParameterDel.Unchecked
        chkImportExcelParameterName.IsEnabled = True
        chkImportExcelParameterName1.IsEnabled = True
        chkImportExcelParameterName2.IsEnabled = True
        chkImportExcelParameterName3.IsEnabled = True
    End Sub
End Class
