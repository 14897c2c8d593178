' Exports the folder names of each family folder listed in LstFESelect to a new, visible Excel
' sheet, and writes the same names back into each folder's Gruppe.xml. For each list item the
' handler builds the file path from the item and strTrennzeichen, and reads Name, Name1, Name2 and
' Name3 through clsXML. It then fills an existing Folder element, adds one, or creates the whole
' file before adding one. Each family takes three sheet rows: a path row, a names row and a blank
' spacer. Failures per family are counted and shown in LblFEToExcelError when the loop ends.
Imports System.IO
Imports System.Drawing
Imports System.Windows
Imports System.Xml
Imports Autodesk.Revit.DB
Imports tinCommands
Imports Autodesk.Revit.UI

Partial Public Class WpfTinTranslation
    Inherits System.Windows.Window


    ''' <summary>
    ''' Handles the export button and needs at least one item in LstFESelect; otherwise it stops
    ''' before Excel is started. Excel is driven by late-bound COM through Object variables, so
    ''' members of the workbook and sheet are resolved only at run time.
    ''' </summary>
    Private Sub CmdFEToExcel_Click(sender As Object, e As RoutedEventArgs) Handles CmdFEToExcel.Click
        If mywpfTinTranslation.LstFESelect.Items.Count = 0 Then
            System.Windows.Forms.MessageBox.Show("no Family selected")
            Exit Sub
        End If
        ' The wait cursor stays until the end of the handler and is reset after the outer Try,
        ' whether or not that Try failed.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        mywpfTinTranslation.LblFEToExcelError.Text = ""
        Dim xmlStore = New clsXML
        Dim iRow, iCol, iCount, i As Integer

        ' These are held as Object, so no Excel interop reference is needed; they are cleared at
        ' the end while Excel is left running for the user.
        Dim ExcelApp, ExcelWb, ExcelWsh As Object
        iRow = 0
        Try

            'Excel AnwendungObjekt anlegen
            ExcelApp = CreateObject("Excel.Application")
            ' Adds a new workbook and uses its first sheet; making it visible before writing lets
            ' the user watch the rows fill in.
            ExcelWb = ExcelApp.Workbooks.Add
            ExcelWsh = ExcelWb.Worksheets(1)
            ExcelApp.Visible = True
            iCol = 1
            iRow = 1
            ' Row 1 is the header, and the four names are later written under it in columns 2 to
            ' 5, in the order Name, Name1, Name2, Name3.
            ExcelWsh.Cells(iRow, 1).Value = "Art"
            ExcelWsh.Cells(iRow, 2).Value = "Deutsch"
            ExcelWsh.Cells(iRow, 3).Value = "Francaise"
            ExcelWsh.Cells(iRow, 4).Value = "Italiano"
            ExcelWsh.Cells(iRow, 5).Value = "English"
            ' Data starts lower down: iRow becomes 2 here and the loop adds one more before the
            ' first path row, so row 2 stays empty.
            iRow = iRow + 1
            iCount = 0
            ExcelWsh.Range(ExcelWsh.Cells(1, 1), ExcelWsh.Cells(1, 5)).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.Yellow)
            ' The column fills run to row ten times the number of families, which covers the three
            ' rows each family uses; for 2 families the colour reaches row 20 while the data ends
            ' at row 7.
            ExcelWsh.Range(ExcelWsh.Cells(2, 1), ExcelWsh.Cells(mywpfTinTranslation.LstFESelect.Items.Count * 10, 1)).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.Yellow)
            ExcelWsh.Range(ExcelWsh.Cells(2, 2), ExcelWsh.Cells(mywpfTinTranslation.LstFESelect.Items.Count * 10, 2)).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightBlue)
            ExcelWsh.Range(ExcelWsh.Cells(2, 3), ExcelWsh.Cells(mywpfTinTranslation.LstFESelect.Items.Count * 10, 3)).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightGreen)
            ExcelWsh.Range(ExcelWsh.Cells(2, 4), ExcelWsh.Cells(mywpfTinTranslation.LstFESelect.Items.Count * 10, 4)).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightGoldenrodYellow)
            ExcelWsh.Range(ExcelWsh.Cells(2, 5), ExcelWsh.Cells(mywpfTinTranslation.LstFESelect.Items.Count * 10, 5)).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightSalmon)
            ' Each iteration handles one family folder; exceptions in the XML work are caught per
            ' family, so the next item still runs.
            For iFamily As Integer = 0 To mywpfTinTranslation.LstFESelect.Items.Count - 1


                ' arrayTyp is reset and the four names start empty, so a family without Gruppe.xml
                ' never inherits names from the previous item.
                arrayTyp = Nothing
                i = 0
                Dim aName As String = ""
                Dim aName1 As String = ""
                Dim aName2 As String = ""
                Dim aName3 As String = ""

                Dim xmlDoc As New XmlDocument
                ' strRFAName is class-level state set per item; it is both the base of the XML
                ' path and the source of the fallback folder name.
                strRFAName = mywpfTinTranslation.LstFESelect.Items(iFamily)

                ' This is the first row of a family: the label goes in column 1 and the full
                ' Gruppe.xml path spans merged columns 2 to 5.
                iRow = iRow + 1
                ExcelWsh.Cells(iRow, 1).Value = "Path Name"
                ExcelWsh.Range(ExcelWsh.Cells(iRow, 2), ExcelWsh.Cells(iRow, 5)).Merge()
                ExcelWsh.Cells(iRow, 2).Value = strRFAName & strTrennzeichen & "Gruppe.xml"
                iRow = iRow + 1


                Dim Path = strRFAName & strTrennzeichen & "Gruppe.xml"
                ' Only an existing file is read, and the returned values are trimmed, so a name
                ' made only of spaces counts as empty below.
                If File.Exists(Path) Then
                    aName = xmlStore.funXMLWertLesen(Path, "Folder", "Name").Trim
                    aName1 = xmlStore.funXMLWertLesen(Path, "Folder", "Name1").Trim
                    aName2 = xmlStore.funXMLWertLesen(Path, "Folder", "Name2").Trim
                    aName3 = xmlStore.funXMLWertLesen(Path, "Folder", "Name3").Trim
                End If
                ' The second row of a family holds the four names; its cells are filled by
                ' whichever branch below applies.
                ExcelWsh.Cells(iRow, 1).Value = "Folder Name"
                If File.Exists(Path) Then
                    Try

                        xmlDoc.Load(Path)
                        Dim xmlRoot As XmlNode = xmlDoc.DocumentElement
                        Dim xmlFolderNodes As XmlNodeList
                        Dim xmlWhileNode As XmlNode
                        ' Only Folder elements directly under the root element are looked at.
                        xmlFolderNodes = xmlRoot.SelectNodes("Folder")
                        ' With no Folder element yet, one is appended with Name, Name1, Name2 and
                        ' Name3 children in that order, which is the order the positional update
                        ' below expects.
                        If xmlFolderNodes.Count = 0 Then

                            Try

                                xmlWhileNode = xmlDoc.CreateElement("Folder")
                                xmlRoot.AppendChild(xmlWhileNode)

                                Dim xmlWItemdown As XmlNode = xmlWhileNode.AppendChild(xmlDoc.CreateElement("Name"))
                                ' An empty Name falls back to the item's last path segment without
                                ' extension; for example, an item ending in \Doors gives Doors, so
                                ' the Name cell is normally not pink in this branch.
                                If aName = "" Then
                                    xmlWItemdown.InnerText = System.IO.Path.GetFileNameWithoutExtension(strRFAName)
                                    ExcelWsh.Cells(iRow, 2).Value = System.IO.Path.GetFileNameWithoutExtension(strRFAName)
                                Else
                                    xmlWItemdown.InnerText = aName
                                    ExcelWsh.Cells(iRow, 2).Value = aName
                                End If

                                ' Writing an empty string leaves the cell empty, and the
                                ' late-bound comparison with Nothing is then true, so missing
                                ' names are marked light pink.
                                If ExcelWsh.Cells(iRow, 2).Value = Nothing Then
                                    ExcelWsh.Cells(iRow, 2).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                                End If
                                xmlWItemdown = Nothing

                                Dim xmlWItem1 As XmlNode = xmlWhileNode.AppendChild(xmlDoc.CreateElement("Name1"))
                                xmlWItem1.InnerText = aName1
                                ExcelWsh.Cells(iRow, 3).Value = aName1
                                If ExcelWsh.Cells(iRow, 3).Value = Nothing Then
                                    ExcelWsh.Cells(iRow, 3).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                                End If
                                xmlWItem1 = Nothing

                                Dim xmlWItem2 As XmlNode = xmlWhileNode.AppendChild(xmlDoc.CreateElement("Name2"))
                                xmlWItem2.InnerText = aName2
                                ExcelWsh.Cells(iRow, 4).Value = aName2
                                If ExcelWsh.Cells(iRow, 4).Value = Nothing Then
                                    ExcelWsh.Cells(iRow, 4).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                                End If
                                xmlWItem2 = Nothing

                                Dim xmlWItem3 As XmlNode = xmlWhileNode.AppendChild(xmlDoc.CreateElement("Name3"))
                                xmlWItem3.InnerText = aName3
                                ExcelWsh.Cells(iRow, 5).Value = aName3
                                If ExcelWsh.Cells(iRow, 5).Value = Nothing Then
                                    ExcelWsh.Cells(iRow, 5).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                                End If
                                xmlWItem3 = Nothing

                                ' The file is saved only after all four children are added; if any
                                ' step in this block throws, the error is counted and the file
                                ' keeps its previous content.
                                xmlDoc.Save(Path)
                            Catch ex As Exception
                                iCount = iCount + 1
                            End Try
                        Else


                            ' Every Folder element gets the same four values, and the file is
                            ' saved once per element; the sheet row is rewritten each time with
                            ' identical values. This branch has no file-name fallback for Name, so
                            ' an empty Name is shown pink.
                            For m = 0 To xmlFolderNodes.Count - 1
                                ' The existing Folder element is matched by child position, not by
                                ' name: children 0 to 3 are taken as Name, Name1, Name2 and Name3.
                                ' If a Folder has fewer than four children this throws, the catch
                                ' below counts it as an error, and that family's row stays partly blank.
                                xmlFolderNodes(m).ChildNodes(0).InnerText = aName
                                xmlFolderNodes(m).ChildNodes(1).InnerText = aName1
                                xmlFolderNodes(m).ChildNodes(2).InnerText = aName2
                                xmlFolderNodes(m).ChildNodes(3).InnerText = aName3
                                xmlDoc.Save(Path)

                                ExcelWsh.Cells(iRow, 2).Value = aName
                                If ExcelWsh.Cells(iRow, 2).Value = Nothing Then
                                    ExcelWsh.Cells(iRow, 2).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                                End If

                                ExcelWsh.Cells(iRow, 3).Value = aName1
                                If ExcelWsh.Cells(iRow, 3).Value = Nothing Then
                                    ExcelWsh.Cells(iRow, 3).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                                End If

                                ExcelWsh.Cells(iRow, 4).Value = aName2
                                If ExcelWsh.Cells(iRow, 4).Value = Nothing Then
                                    ExcelWsh.Cells(iRow, 4).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                                End If

                                ExcelWsh.Cells(iRow, 5).Value = aName3
                                If ExcelWsh.Cells(iRow, 5).Value = Nothing Then
                                    ExcelWsh.Cells(iRow, 5).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' Catches failures from loading or updating an existing file; the family's
                        ' names row may then be only partly filled.
                        iCount = iCount + 1
                    End Try
                Else
                    ' With no Gruppe.xml yet, a skeleton with an XML declaration, a tinprb1 root
                    ' and an empty Attribut element is written first. This Save is outside any
                    ' inner Try, so a failure here goes to the outer catch and ends the whole
                    ' export without setting the result label.
                    xmlDoc.PrependChild(xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "yes"))
                    Dim xmlRoot As XmlNode
                    xmlRoot = xmlDoc.CreateElement("tinprb1")
                    xmlDoc.AppendChild(xmlRoot)
                    Dim xmlWhileNode As XmlNode
                    xmlWhileNode = xmlDoc.CreateElement("Attribut")
                    xmlRoot.AppendChild(xmlWhileNode)
                    xmlDoc.Save(Path)
                    Try

                        ' The skeleton is reloaded from disk and a Folder element is appended as
                        ' in the branch above; all four names are still empty here, so Name takes
                        ' the folder's name and columns 3 to 5 turn pink.
                        xmlDoc.Load(Path)
                        xmlRoot = xmlDoc.DocumentElement
                        xmlWhileNode = xmlDoc.CreateElement("Folder")
                        xmlRoot.AppendChild(xmlWhileNode)

                        Dim xmlWItemdown As XmlNode = xmlWhileNode.AppendChild(xmlDoc.CreateElement("Name"))
                        If aName = "" Then
                            xmlWItemdown.InnerText = System.IO.Path.GetFileNameWithoutExtension(strRFAName)
                            ExcelWsh.Cells(iRow, 2).Value = System.IO.Path.GetFileNameWithoutExtension(strRFAName)
                        Else
                            xmlWItemdown.InnerText = aName
                            ExcelWsh.Cells(iRow, 2).Value = aName
                        End If

                        If ExcelWsh.Cells(iRow, 2).Value = Nothing Then
                            ExcelWsh.Cells(iRow, 2).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                        End If


                        xmlWItemdown = Nothing

                        Dim xmlWItem1 As XmlNode = xmlWhileNode.AppendChild(xmlDoc.CreateElement("Name1"))
                        xmlWItem1.InnerText = aName1
                        ExcelWsh.Cells(iRow, 3).Value = aName1
                        If ExcelWsh.Cells(iRow, 3).Value = Nothing Then
                            ExcelWsh.Cells(iRow, 3).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                        End If
                        xmlWItem1 = Nothing

                        Dim xmlWItem2 As XmlNode = xmlWhileNode.AppendChild(xmlDoc.CreateElement("Name2"))
                        xmlWItem2.InnerText = aName2
                        ExcelWsh.Cells(iRow, 4).Value = aName2
                        If ExcelWsh.Cells(iRow, 4).Value = Nothing Then
                            ExcelWsh.Cells(iRow, 4).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                        End If
                        xmlWItem2 = Nothing

                        Dim xmlWItem3 As XmlNode = xmlWhileNode.AppendChild(xmlDoc.CreateElement("Name3"))
                        xmlWItem3.InnerText = aName3
                        ExcelWsh.Cells(iRow, 5).Value = aName3
                        If ExcelWsh.Cells(iRow, 5).Value = Nothing Then
                            ExcelWsh.Cells(iRow, 5).Interior.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.LightPink)
                        End If
                        xmlWItem3 = Nothing
                        xmlDoc.Save(Path)
                    Catch ex As Exception
                        iCount = iCount + 1
                    End Try
                End If


                ' The third row of each family is left blank as a spacer, so family k (counting
                ' from 0) has its path on row 3 + 3k and its names on row 4 + 3k.
                iRow = iRow + 1
            Next
            ' The count is the number of families whose XML step threw; this line is reached only
            ' when the outer Try did not fail.
            mywpfTinTranslation.LblFEToExcelError.Text = "Finish with " & iCount.ToString & " Error!!!"
            ' UserControl hands the Excel instance to the user, so it stays open after the
            ' references below are dropped.
            ExcelApp.UserControl = True
        Catch ex As Exception
            ' Errors outside the per-family catches, such as Excel failing to start, end the
            ' export and are shown in a message box.
            MsgBox(ex.Message)

        End Try
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        ' Only the .NET references are cleared; the workbook is neither closed nor saved.
        ExcelApp = Nothing
        ExcelWsh = Nothing
        ExcelWb = Nothing

    End Sub

End Class
