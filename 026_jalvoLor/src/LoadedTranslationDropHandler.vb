' Handles a drop by exporting translation data for selected Revit families into a new, visible
' Excel workbook driven through late-bound COM. Execute reads intTranslationArt and runs
' subTranslationArt0 or subTranslationArt1. Both routines make sure each listed family is loaded
' into the active document, copying a file to a temporary .rfa and loading it inside a transaction
' when it is absent. Both then write rows down the sheet with a running row counter.
' subTranslationArt0 gathers types and parameter entries into a ClsFamilyItem, can place a
' temporary instance to read parameter values, and writes each entry through WriteLineExcel.
' subTranslationArt1 lists text and geometry type parameters. __subTranslationArt0 instead keeps a
' sidecar XML file beside each family in step with the family's types.
Imports System.IO
Imports System.Xml
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Public Class LoadedTranslationDropHandler
    Implements IDropHandler

    ''' <summary>
    ''' The data argument plays no part here. The mode comes only from intTranslationArt, and any
    ''' value other than 0 or 1 returns without opening Excel or touching the document.
    ''' </summary>
    Public Sub Execute(uidoc As UIDocument, data As Object) Implements IDropHandler.Execute
        Select Case intTranslationArt
            Case 0
                subTranslationArt0(uidoc)
            Case 1
                subTranslationArt1(uidoc)
        End Select

    End Sub

#Region "0 Family laden und exportieren"
    ''' <summary>
    ''' For every path in LstSelect, this reads four family names from a sibling .xml file and
    ''' collects the names of the family's types, loading the family first when needed. It writes a
    ''' family row and one row per type, then rewrites the XML so that it holds a Family node and
    ''' Typ nodes for the current types. Execute calls only subTranslationArt0 and
    ''' subTranslationArt1, not this routine. lngFehler counts items whose family could not be found
    ''' even after loading.
    ''' </summary>
    Private Sub __subTranslationArt0(uidoc As UIDocument)
        '################################################################################################################
        '################################################################################################################
        Dim XL, XLb, xlSheet
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        ' With nothing selected, the method returns before Excel is started, so no empty workbook
        ' is left open.
        If mywpfTinTranslation.LstSelect.Items.Count = 0 Then
            System.Windows.Forms.MessageBox.Show("no Family selected")
            Exit Sub
        End If
        '################################################################################################################
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        '################################################################################################################
        mywpfTinTranslation.LblFamilyXMLToExcelError.Text = ""
        '################################################################################################################
        Dim lngFehler As Integer = 0
        ' objClass reads single values from an XML file by section and key. It is used only to get
        ' the Family name entries Name to Name3.
        Dim objClass As New TinINI.clsXML
        '################################################################################################################
        Try
            '####################################################################
            XL = CreateObject("Excel.Application")
            ' Excel is reached by late binding, so XL, XLb and xlSheet are untyped Objects and
            ' every Cells, Range and Interior call is resolved at run time.
            XLb = XL.Workbooks.Add
            xlSheet = XLb.Worksheets(1)
            ' The workbook is made visible at once, so rows appear while the loop runs.
            ' UserControl is set at the end so that the instance stays open for the user.
            XL.Visible = True
            '####################################################################
            x = 1
            y = 1
            '####################################################################
            xlSheet.Cells(y, 1).Value = "Art"
            xlSheet.Cells(y, 2).Value = "Deutsch"
            xlSheet.Cells(y, 3).Value = "Francaise"
            xlSheet.Cells(y, 4).Value = "Italiano"
            xlSheet.Cells(y, 5).Value = "English"
            xlSheet.Cells(y, 6).Value = "Guid"
            xlSheet.Cells(y, 7).Value = "Typ"
            y += 1
            lngFehler = 0
            ' The colour bands are sized from the item count rather than from the rows actually
            ' written. For example, 3 items colour rows 2 to 30 in columns A to E. Rows written
            ' beyond that keep no band, and pink cells set later override the band.
            xlSheet.Range(xlSheet.Cells(1, 1), xlSheet.Cells(1, 5)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Yellow))
            xlSheet.Range(xlSheet.Cells(2, 1), xlSheet.Cells(mywpfTinTranslation.LstSelect.Items.Count * 10, 1)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Yellow))
            xlSheet.Range(xlSheet.Cells(2, 2), xlSheet.Cells(mywpfTinTranslation.LstSelect.Items.Count * 10, 2)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightBlue))
            xlSheet.Range(xlSheet.Cells(2, 3), xlSheet.Cells(mywpfTinTranslation.LstSelect.Items.Count * 10, 3)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightGreen))
            xlSheet.Range(xlSheet.Cells(2, 4), xlSheet.Cells(mywpfTinTranslation.LstSelect.Items.Count * 10, 4)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightGoldenrodYellow))
            xlSheet.Range(xlSheet.Cells(2, 5), xlSheet.Cells(mywpfTinTranslation.LstSelect.Items.Count * 10, 5)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightSalmon))
            ' arrayTyp is reset for each item because ReDim Preserve below only grows it. Without
            ' the reset, type names from the previous family would be carried into this one.
            For i = 0 To mywpfTinTranslation.LstSelect.Items.Count - 1
                arrayTyp = Nothing
                Dim z As Integer = 0
                Dim strFamilyDeutsch As String = ""
                Dim strFamilyFrancaise As String = ""
                Dim strFamilyItaliano As String = ""
                Dim strFamilyEnglish As String = ""
                ' A fresh XmlDocument is used for each item, so nodes from the previous family's
                ' file never end up in the next one.
                Dim xml_Doc = New System.Xml.XmlDocument()
                '############################################################
                strRFAName = mywpfTinTranslation.LstSelect.Items.Item(i).Name
                '##############################################################
                y += 1
                ' The path row merges B to E so that the long XML path fits in one cell. The text
                ' written is the XML path, not the family path.
                xlSheet.Cells(y, 1).Value = "Path Name"
                xlSheet.Range(xlSheet.Cells(y, 2), xlSheet.Cells(y, 5)).Merge()
                xlSheet.Cells(y, 2).Value = Path.GetDirectoryName(strRFAName) & strTrennzeichen & Path.GetFileNameWithoutExtension(strRFAName) & ".xml"
                y += 1
                '#################################
                Dim strFamilyXML = Path.GetDirectoryName(strRFAName) & strTrennzeichen & Path.GetFileNameWithoutExtension(strRFAName) & ".xml"
                If System.IO.File.Exists(strFamilyXML) Then
                    ' A non-empty Family/Name means the file already holds names, and all four are
                    ' read and trimmed. Otherwise every Typ node is removed and the file is saved
                    ' after each removal, so the type rows are rebuilt from scratch further down.
                    If Not objClass.funXMLWertLesen(strFamilyXML, "Family", "Name") = "" Then
                        strFamilyDeutsch = objClass.funXMLWertLesen(strFamilyXML, "Family", "Name").Trim
                        strFamilyFrancaise = objClass.funXMLWertLesen(strFamilyXML, "Family", "Name1").Trim
                        strFamilyItaliano = objClass.funXMLWertLesen(strFamilyXML, "Family", "Name2").Trim
                        strFamilyEnglish = objClass.funXMLWertLesen(strFamilyXML, "Family", "Name3").Trim
                    Else
                        ' Any load or parse failure here is swallowed. The four names then stay
                        ' empty, and the file name is used as the family name below.
                        Try
                            '#################################################################
                            xml_Doc.Load(strFamilyXML)
                            Dim xRoot As System.Xml.XmlNode = xml_Doc.DocumentElement
                            Dim Knoten = xRoot.SelectNodes("Typ")
                            For ii = 0 To Knoten.Count - 1
                                Knoten.Item(ii).ParentNode.RemoveChild(Knoten.Item(ii))
                                xml_Doc.Save(strFamilyXML)
                            Next
                        Catch
                        End Try
                    End If
                Else
                    '########################################################################
                    strFamilyDeutsch = ""
                End If
                '########################################################################
                Dim FamEinfuegen As FamilySymbol = Nothing
                ' The collector covers every FamilySymbol in the active document. It is filtered
                ' by family name in the loops that follow.
                Dim collector As New FilteredElementCollector(uidoc.Document)
                Dim gefunden As Boolean = False
                Dim strFamilienamen As String = ""
                collector.OfClass(GetType(FamilySymbol))
                ' The family name to match is the German name from the XML when present, otherwise
                ' the item's base file name. A family renamed through the XML is therefore matched
                ' by that name.
                strFamilienamen = strFamilyDeutsch
                If strFamilienamen = "" Then
                    strFamilienamen = Path.GetFileNameWithoutExtension(strRFAName)
                End If
                ' Every type of the matching family is appended to arrayTyp. z is both the next
                ' free index and the count, so after 3 matches arrayTyp holds indexes 0 to 2.
                For Each typeInstance As FamilySymbol In collector
                    If typeInstance.Family.Name = strFamilienamen Then
                        ReDim Preserve arrayTyp(z)
                        arrayTyp(z) = typeInstance.Name
                        z += 1
                        gefunden = True
                    End If
                Next
                '###################################################################
                If gefunden = False Then
                    ' Only .prb files are copied, overwriting into the PRB folder under the user's
                    ' temp directory with an .rfa extension, and strRFAName is redirected to the
                    ' copy. Other extensions are loaded from where they are. A failed copy shows
                    ' the message and ends the whole export, skipping the remaining items and the
                    ' final status text.
                    Try
                        Select Case System.IO.Path.GetExtension(strRFAName)
                            Case ".prb"
                                System.IO.File.Copy(strRFAName, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strRFAName) & ".rfa", True)

                                '############################################################
                                strRFAName = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strRFAName) & ".rfa"
                        End Select
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        Exit Sub
                    End Try
                    '##########################################################################
                    Dim tranData As Transaction = New Transaction(uidoc.Document)
                    ' Loading a family changes the document, so it runs inside a transaction. The
                    ' transaction is committed whether LoadFamily succeeds or not, which keeps
                    ' nothing open when the next item starts.
                    tranData.Start("FamilyInsert")
                    '#################################################
                    Dim LoadedFamily As Family = Nothing
                    Dim successful As Boolean = uidoc.Document.LoadFamily(strRFAName, LoadedFamily)
                    If Not successful Then
                        tranData.Commit()

                    Else
                        ' After a successful load, symbols are matched on the base name of the
                        ' loaded file, which may be the temp copy, rather than on strFamilienamen.
                        For Each typeInstance As FamilySymbol In collector
                            If typeInstance.Family.Name = Path.GetFileNameWithoutExtension(strRFAName) Then
                                ReDim Preserve arrayTyp(z)
                                arrayTyp(z) = typeInstance.Name
                                z += 1
                                gefunden = True
                            End If
                        Next
                        tranData.Commit()
                    End If
                End If
                '####################################################################
                If gefunden = True Then
                    ' An existing XML file without a Family node gets one with Name, Name1, Name2
                    ' and Name3. Name falls back to the file name, and the sheet row is written at
                    ' the same time.
                    xlSheet.Cells(y, 1).Value = "Family Name"
                    If System.IO.File.Exists(strFamilyXML) Then
                        Try
                            xml_Doc.Load(strFamilyXML)
                            Dim xRoot As System.Xml.XmlNode = xml_Doc.DocumentElement
                            Dim Knoten = xRoot.SelectNodes("Family")
                            If Knoten.Count = 0 Then
                                Try
                                    Dim Familie = xml_Doc.CreateElement("Family")
                                    xRoot.AppendChild(Familie)
                                    Dim Knoten_Family As XmlNode
                                    Knoten_Family = Familie.AppendChild(xml_Doc.CreateElement("Name"))
                                    If strFamilyDeutsch = "" Then
                                        Knoten_Family.InnerText = System.IO.Path.GetFileNameWithoutExtension(strRFAName)
                                        xlSheet.Cells(y, 2).Value = System.IO.Path.GetFileNameWithoutExtension(strRFAName)
                                    Else
                                        Knoten_Family.InnerText = strFamilyDeutsch
                                        xlSheet.Cells(y, 2).Value = strFamilyDeutsch
                                    End If
                                    ' An empty cell compares equal to Nothing under late binding,
                                    ' so each translation column that is still empty is marked
                                    ' pink for the user to fill in.
                                    If xlSheet.Cells(y, 2).Value = Nothing Then
                                        xlSheet.Cells(y, 2).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If
                                    Knoten_Family = Nothing
                                    Dim Knoten_Family1 As XmlNode
                                    Knoten_Family1 = Familie.AppendChild(xml_Doc.CreateElement("Name1"))
                                    Knoten_Family1.InnerText = strFamilyFrancaise
                                    xlSheet.Cells(y, 3).Value = strFamilyFrancaise
                                    If xlSheet.Cells(y, 3).Value = Nothing Then
                                        xlSheet.Cells(y, 3).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If
                                    Knoten_Family1 = Nothing

                                    Dim Knoten_Family2 As XmlNode
                                    Knoten_Family2 = Familie.AppendChild(xml_Doc.CreateElement("Name2"))
                                    Knoten_Family2.InnerText = strFamilyItaliano
                                    xlSheet.Cells(y, 4).Value = strFamilyItaliano
                                    If xlSheet.Cells(y, 4).Value = Nothing Then
                                        xlSheet.Cells(y, 4).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If
                                    Knoten_Family2 = Nothing

                                    Dim Knoten_Family3 As XmlNode
                                    Knoten_Family3 = Familie.AppendChild(xml_Doc.CreateElement("Name3"))
                                    Knoten_Family3.InnerText = strFamilyEnglish
                                    xlSheet.Cells(y, 5).Value = strFamilyEnglish
                                    If xlSheet.Cells(y, 5).Value = Nothing Then
                                        xlSheet.Cells(y, 5).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If
                                    Knoten_Family3 = Nothing
                                    xml_Doc.Save(strFamilyXML)
                                Catch

                                End Try
                            Else
                                '#################################################################
                                For ii = 0 To Knoten.Count - 1
                                    ' Each existing Family node is expected to hold at least four
                                    ' children in the order Name, Name1, Name2, Name3. With fewer,
                                    ' the index throws, the outer Catch swallows it, and the
                                    ' remaining cells of the family row stay unwritten.
                                    Knoten.Item(ii).ChildNodes(0).InnerText = strFamilyDeutsch
                                    Knoten.Item(ii).ChildNodes(1).InnerText = strFamilyFrancaise
                                    Knoten.Item(ii).ChildNodes(2).InnerText = strFamilyItaliano
                                    Knoten.Item(ii).ChildNodes(3).InnerText = strFamilyEnglish
                                    xml_Doc.Save(strFamilyXML)
                                    xlSheet.Cells(y, 2).Value = strFamilyDeutsch
                                    If xlSheet.Cells(y, 2).Value = Nothing Then
                                        xlSheet.Cells(y, 2).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If
                                    xlSheet.Cells(y, 3).Value = strFamilyFrancaise
                                    If xlSheet.Cells(y, 3).Value = Nothing Then
                                        xlSheet.Cells(y, 3).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If
                                    xlSheet.Cells(y, 4).Value = strFamilyItaliano
                                    If xlSheet.Cells(y, 4).Value = Nothing Then
                                        xlSheet.Cells(y, 4).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If
                                    xlSheet.Cells(y, 5).Value = strFamilyEnglish
                                    If xlSheet.Cells(y, 5).Value = Nothing Then
                                        xlSheet.Cells(y, 5).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If
                                Next
                            End If
                        Catch

                        End Try
                    Else
                        ' xml_Doc is still empty here because the file does not exist. The
                        ' declaration, the tinprb1 root and an empty Attribut element are created
                        ' and saved first, so that the reload below has a valid document to
                        ' extend.
                        xml_Doc.PrependChild(xml_Doc.CreateXmlDeclaration("1.0", "utf-8", "yes"))
                        Dim root = xml_Doc.CreateElement("tinprb1")
                        xml_Doc.AppendChild(root)
                        Dim Attribut = xml_Doc.CreateElement("Attribut")
                        root.AppendChild(Attribut)
                        xml_Doc.Save(strFamilyXML)
                        '##################################################
                        Try
                            ' The file just saved is reloaded and given the Family node, with the
                            ' same fallback to the file name as in the branch above.
                            xml_Doc.Load(strFamilyXML)
                            Dim xRoot As System.Xml.XmlNode = xml_Doc.DocumentElement

                            '*************************************************************
                            Dim Familie = xml_Doc.CreateElement("Family")
                            xRoot.AppendChild(Familie)
                            Dim Knoten_Family As XmlNode
                            Knoten_Family = Familie.AppendChild(xml_Doc.CreateElement("Name"))
                            If strFamilyDeutsch = "" Then
                                Knoten_Family.InnerText = System.IO.Path.GetFileNameWithoutExtension(strRFAName)
                                xlSheet.Cells(y, 2).Value = System.IO.Path.GetFileNameWithoutExtension(strRFAName)
                            Else
                                Knoten_Family.InnerText = strFamilyDeutsch
                                xlSheet.Cells(y, 2).Value = strFamilyDeutsch
                            End If
                            If xlSheet.Cells(y, 2).Value = Nothing Then
                                xlSheet.Cells(y, 2).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                            End If
                            Knoten_Family = Nothing

                            Dim Knoten_Family1 As XmlNode
                            Knoten_Family1 = Familie.AppendChild(xml_Doc.CreateElement("Name1"))
                            Knoten_Family1.InnerText = strFamilyFrancaise
                            xlSheet.Cells(y, 3).Value = strFamilyFrancaise
                            If xlSheet.Cells(y, 3).Value = Nothing Then
                                xlSheet.Cells(y, 3).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                            End If
                            Knoten_Family1 = Nothing

                            Dim Knoten_Family2 As XmlNode
                            Knoten_Family2 = Familie.AppendChild(xml_Doc.CreateElement("Name2"))
                            Knoten_Family2.InnerText = strFamilyItaliano
                            xlSheet.Cells(y, 4).Value = strFamilyItaliano
                            If xlSheet.Cells(y, 4).Value = Nothing Then
                                xlSheet.Cells(y, 4).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                            End If
                            Knoten_Family2 = Nothing

                            Dim Knoten_Family3 As XmlNode
                            Knoten_Family3 = Familie.AppendChild(xml_Doc.CreateElement("Name3"))
                            Knoten_Family3.InnerText = strFamilyEnglish
                            xlSheet.Cells(y, 5).Value = strFamilyEnglish
                            If xlSheet.Cells(y, 5).Value = Nothing Then
                                xlSheet.Cells(y, 5).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                            End If
                            Knoten_Family3 = Nothing

                            xml_Doc.Save(strFamilyXML)

                        Catch

                        End Try

                    End If
                    ' y moves past the family row, so type rows begin directly beneath it.
                    y += 1
                    '#########################################################
                    Dim gefundenTyp As Boolean = False
                    ' arrayTyp holds at least one name here, because gefunden is only set when a
                    ' name was added. The XML is reloaded for each type, so Typ nodes appended for
                    ' earlier types are included in the search.
                    For z = 0 To arrayTyp.Length - 1
                        Try
                            xml_Doc.Load(strFamilyXML)
                            '###############################
                            Dim xRoot As System.Xml.XmlNode = xml_Doc.DocumentElement
                            Dim TypKnoten = xRoot.SelectNodes("Typ")
                            For ii = 0 To TypKnoten.Count - 1
                                If TypKnoten.Item(ii).ChildNodes(0).InnerText = arrayTyp(z) Then
                                    xlSheet.Cells(y, 1).Value = "Type Name"
                                    ' Each child read has its own Try. A Typ node with fewer than
                                    ' four children writes an empty cell for each missing child,
                                    ' and that cell is then marked pink.
                                    Try : xlSheet.Cells(y, 2).Value = TypKnoten.Item(ii).ChildNodes(0).InnerText : Catch : xlSheet.Cells(y, 2).Value = "" : End Try

                                    If xlSheet.Cells(y, 2).Value = Nothing Then
                                        xlSheet.Cells(y, 2).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If

                                    Try
                                        xlSheet.Cells(y, 3).Value = TypKnoten.Item(ii).ChildNodes(1).InnerText
                                    Catch
                                        xlSheet.Cells(y, 3).Value = ""
                                    End Try
                                    If xlSheet.Cells(y, 3).Value = Nothing Then
                                        xlSheet.Cells(y, 3).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If
                                    Try
                                        xlSheet.Cells(y, 4).Value = TypKnoten.Item(ii).ChildNodes(2).InnerText
                                    Catch
                                        xlSheet.Cells(y, 4).Value = ""
                                    End Try
                                    If xlSheet.Cells(y, 4).Value = Nothing Then
                                        xlSheet.Cells(y, 4).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If
                                    Try
                                        xlSheet.Cells(y, 5).Value = TypKnoten.Item(ii).ChildNodes(3).InnerText
                                    Catch
                                        xlSheet.Cells(y, 5).Value = ""
                                    End Try
                                    If xlSheet.Cells(y, 5).Value = Nothing Then
                                        xlSheet.Cells(y, 5).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                    End If
                                    gefundenTyp = True
                                    Exit For
                                End If
                            Next
                        Catch

                        End Try
                        ' The appended Typ node carries the type name in Name and empty Name1 to
                        ' Name3. It is saved straight away, and the sheet row shows the three
                        ' translation cells pink.
                        If Not gefundenTyp Then
                            '########################################
                            Try
                                xml_Doc.Load(strFamilyXML)
                                Dim xRoot As System.Xml.XmlNode = xml_Doc.DocumentElement
                                Dim Typ = xml_Doc.CreateElement("Typ")
                                xRoot.AppendChild(Typ)
                                Dim Knoten_Name As XmlNode
                                Knoten_Name = Typ.AppendChild(xml_Doc.CreateElement("Name"))
                                Knoten_Name.InnerText = arrayTyp(z)
                                Knoten_Name = Nothing

                                Dim Knoten_Name1 As XmlNode
                                Knoten_Name1 = Typ.AppendChild(xml_Doc.CreateElement("Name1"))
                                Knoten_Name1.InnerText = ""
                                Knoten_Name1 = Nothing

                                Dim Knoten_Name2 As XmlNode
                                Knoten_Name2 = Typ.AppendChild(xml_Doc.CreateElement("Name2"))
                                Knoten_Name2.InnerText = ""
                                Knoten_Name2 = Nothing

                                Dim Knoten_Name3 As XmlNode
                                Knoten_Name3 = Typ.AppendChild(xml_Doc.CreateElement("Name3"))
                                Knoten_Name3.InnerText = ""
                                Knoten_Name3 = Nothing
                                xml_Doc.Save(strFamilyXML)
                                '###############################################
                                xlSheet.Cells(y, 1).Value = "Type Name"
                                xlSheet.Cells(y, 2).Value = arrayTyp(z)
                                xlSheet.Cells(y, 3).Value = ""
                                xlSheet.Cells(y, 4).Value = ""
                                xlSheet.Cells(y, 5).Value = ""
                                If xlSheet.Cells(y, 2).Value = Nothing Then
                                    xlSheet.Cells(y, 2).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                End If
                                If xlSheet.Cells(y, 3).Value = Nothing Then
                                    xlSheet.Cells(y, 3).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                End If
                                If xlSheet.Cells(y, 4).Value = Nothing Then
                                    xlSheet.Cells(y, 4).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                End If
                                If xlSheet.Cells(y, 5).Value = Nothing Then
                                    xlSheet.Cells(y, 5).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
                                End If

                            Catch

                            End Try
                        End If
                        ' Every entry of arrayTyp takes exactly one row, whether it was found in
                        ' the XML or newly appended.
                        y += 1
                    Next
                    '####################################################################
                    Try
                        ' This final pass compares each Typ node's Name against arrayTyp and
                        ' removes the node when the flag stays False. The file is saved after each
                        ' removal.
                        gefundenTyp = False
                        xml_Doc.Load(strFamilyXML)
                        Dim xRoot As System.Xml.XmlNode = xml_Doc.DocumentElement
                        Dim TypKnoten = xRoot.SelectNodes("Typ")
                        For ii = 0 To TypKnoten.Count - 1
                            For z = 0 To arrayTyp.Length - 1
                                If TypKnoten.Item(ii).ChildNodes(0).InnerText = arrayTyp(z) Then
                                    gefundenTyp = True
                                    Exit For
                                End If
                            Next
                            If Not gefundenTyp Then
                                TypKnoten.Item(ii).ParentNode.RemoveChild(TypKnoten.Item(ii))
                                xml_Doc.Save(strFamilyXML)
                            End If
                        Next
                    Catch

                    End Try
                Else
                    ' Only items whose family was found neither before nor after loading are
                    ' counted. Failures swallowed inside the XML blocks do not raise the count.
                    lngFehler += 1
                End If
                '###############################################################
                '####################################################
            Next
            '###########################################################
            mywpfTinTranslation.LblFamilyXMLToExcelError.Text = "Finish with " & lngFehler.ToString & " Error!!!"
            '############################################################
            XL.UserControl = True
            '############################################################
        Catch ex As Exception
            ' Any exception that escapes the item loop ends the export with a message box. The
            ' error label is then left empty, because it is only set after the loop completes.
            MsgBox(ex.Message)
        End Try
        '##############################################
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        '##############################################################
        '####################################################
        XL = Nothing
        ' Clearing the references does not close Excel. The workbook stays open for the user, who
        ' was handed control above.
        xlSheet = Nothing
        XLb = Nothing
        '##############################################################

    End Sub
#End Region
    ''' <summary>
    ''' For each DataPRB item in LstSelect, this builds a ClsFamilyItem from the item's path. It
    ''' loads the family into the document if no symbol of that name exists and adds each missing
    ''' type and each selected parameter entry. When bolParameterueberschreiben is set, it reads
    ''' parameter values from a temporary instance. Finally it writes the family row, the family
    ''' parameter rows and each type with its parameters through WriteLineExcel.
    ''' </summary>
    Private Sub subTranslationArt0(uidoc As UIDocument)
        '################################################################################################################
        '################################################################################################################
        Dim XL, XLb, xlSheet
        Dim i As Integer
        Dim y As Integer
        ' With nothing selected, the method returns before Excel is started.
        If mywpfTinTranslation.LstSelect.Items.Count = 0 Then
            System.Windows.Forms.MessageBox.Show("no Family selected")
            Exit Sub
        End If
        '################################################################################################################
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        '################################################################################################################
        mywpfTinTranslation.LblFamilyXMLToExcelError.Text = ""
        '################################################################################################################
        Try
            '####################################################################
            XL = CreateObject("Excel.Application")
            XLb = XL.Workbooks.Add
            xlSheet = XLb.Worksheets(1)
            XL.Visible = True
            '####################################################################
            i = 1
            ' Row 1 holds the headers. The loop increments y before writing, so the first path row
            ' lands on row 3.
            y = 1
            '####################################################################
            xlSheet.Cells(y, 1).Value = "Art"
            xlSheet.Cells(y, 2).Value = "Deutsch"
            xlSheet.Cells(y, 3).Value = "Francaise"
            xlSheet.Cells(y, 4).Value = "Italiano"
            xlSheet.Cells(y, 5).Value = "English"
            xlSheet.Cells(y, 6).Value = "Guid"
            xlSheet.Cells(y, 7).Value = "Typ"
            y += 1
            '#################################################################
            xlSheet.Range("A:A").Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Yellow))
            xlSheet.Range("B:B").Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightBlue))
            xlSheet.Range("C:C").Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightGreen))
            xlSheet.Range("D:D").Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightGoldenrodYellow))
            xlSheet.Range("E:E").Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightSalmon))

            '#############################################################################################
            For Each item As DataPRB In mywpfTinTranslation.LstSelect.Items
                '################################################################################
                y += 1
                ' The path row shows the sibling .xml path derived from item.Name. B to E are
                ' merged so the path fits in one cell.
                xlSheet.Cells(y, 1).Value = "Path Name"
                xlSheet.Range(xlSheet.Cells(y, 2), xlSheet.Cells(y, 5)).Merge()
                xlSheet.Cells(y, 2).Value = Path.GetDirectoryName(item.Name) & strTrennzeichen & Path.GetFileNameWithoutExtension(item.Name) & ".xml"
                y += 1
                '######################################################################
                Dim strFamilyXML As New ClsFamilyItem(item.Name)

                ' gefunden only records whether any symbol of the family is already in the
                ' document. The types themselves are collected in the second pass below.
                Dim gefunden As Boolean = False
                Dim strRFAPath As String
                '############################################################
                Dim collector As New FilteredElementCollector(uidoc.Document)
                collector.OfClass(GetType(FamilySymbol))

                ' The match is on the item's base file name, and the loop stops at the first hit,
                ' since presence is all that is needed.
                For Each typeInstance As FamilySymbol In collector
                    If typeInstance.Family.Name = Path.GetFileNameWithoutExtension(item.Name) Then
                        gefunden = True
                        Exit For
                    End If
                Next

                '############################################################
                If Not gefunden Then
                    ' Here every missing family is copied as .rfa into the PRB folder under temp,
                    ' whatever its extension. A failed copy throws into the outer Catch and ends
                    ' the whole export.
                    strRFAPath = ""
                    '################################################################
                    System.IO.File.Copy(item.Name, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(item.Name) & ".rfa", True)
                    '############################################################
                    strRFAPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(item.Name) & ".rfa"
                    '############################################################
                    Dim tranData As Transaction = New Transaction(uidoc.Document)
                    tranData.Start("FamilyInsert")
                    '############################################################
                    Dim LoadedFamily As Family = Nothing
                    ' The result of LoadFamily is not checked, and the transaction is committed
                    ' either way. A family that failed to load simply yields no matching symbols
                    ' below.
                    Dim successful As Boolean = uidoc.Document.LoadFamily(strRFAPath, LoadedFamily)
                    '######################################################################
                    tranData.Commit()
                End If
                '####################################################'
                collector.OfClass(GetType(FamilySymbol))
                ' Each symbol of the family that the ClsFamilyItem does not yet know by name
                ' becomes a ClsExportType. Name.Guid holds the type name, and only the language
                ' slot selected by strSprache gets it. For example, "francaise" fills Sprache1.
                ' Any other strSprache value leaves all four slots blank.
                For Each typeInstance As FamilySymbol In collector
                    If typeInstance.Family.Name = Path.GetFileNameWithoutExtension(item.Name) Then
                        If strFamilyXML.FindeType(typeInstance.Name) Is Nothing Then
                            Dim Typ As New ClsExportType
                            Typ.Name.Guid = typeInstance.Name
                            If strSprache = "deutsch" Then
                                Typ.Name.Sprache = typeInstance.Name
                            End If
                            If strSprache = "francaise" Then
                                Typ.Name.Sprache1 = typeInstance.Name
                            End If
                            If strSprache = "italiano" Then
                                Typ.Name.Sprache2 = typeInstance.Name
                            End If
                            If strSprache = "english" Then
                                Typ.Name.Sprache3 = typeInstance.Name
                            End If
                            strFamilyXML.Typen.Add(Typ)
                        Else

                        End If
                    End If
                Next

                ' For each entry in LstParameter, AsFamily adds a family-level entry and AsType
                ' adds one entry to every type. FindeParameter on the Guid keeps each from being
                ' added twice. A parameter with both flags appears in both places. TypeName takes
                ' the type's Sprache slot, which new types only fill when strSprache is "deutsch".
                For Each p As ClsAdd_Parameter In mywpfTinTranslation.LstParameter.Items
                    If p.AsFamily = True Then
                        If strFamilyXML.FindeParameter(p.Guid) Is Nothing Then
                            Dim exportItem As New ClsExportItem
                            exportItem.Name = "Parameter " & p.Name
                            exportItem.Guid = p.Guid
                            strFamilyXML.Parameter.Add(exportItem)
                        Else

                        End If
                    End If
                    If p.AsType = True Then
                        For Each typ In strFamilyXML.Typen
                            If typ.FindeParameter(p.Guid) Is Nothing Then
                                Dim exportItem As New ClsExportItem
                                exportItem.Name = "Parameter " & p.Name
                                exportItem.Guid = p.Guid
                                exportItem.TypeName = typ.Name.Sprache
                                typ.Parameter.Add(exportItem)
                            End If
                        Next
                    End If
                Next

                '############################################################
                If bolParameterueberschreiben Then
                    ' Parameter values can only be read from a placed instance. Each matching type
                    ' is therefore activated, as Revit requires before placement, and placed at
                    ' the origin as a non-structural instance in its own transaction. A placement
                    ' failure rolls back and skips that type.
                    collector.OfClass(GetType(FamilySymbol))
                    For Each typeInstance As FamilySymbol In collector
                        If typeInstance.Family.Name = Path.GetFileNameWithoutExtension(item.Name) Then
                            'Family in das Projekt einsetzen
                            Dim tranData As Transaction = New Transaction(uidoc.Document)
                            tranData.Start("Place Family" & typeInstance.Family.Name)
                            '####################################################
                            If typeInstance.IsActive = False Then
                                typeInstance.Activate()
                            End If
                            Dim pt As XYZ = New XYZ(0, 0, 0)
                            Dim InsertFamily As FamilyInstance = Nothing
                            Try
                                InsertFamily = uidoc.Document.Create.NewFamilyInstance(pt, typeInstance, Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
                            Catch
                                tranData.RollBack()
                                Continue For
                            End Try
                            '####################################################
                            tranData.Commit()
                            ' Typob is looked up by the symbol's name and is expected to be the
                            ' entry added or found in the type pass above.
                            Dim Typob = strFamilyXML.FindeType(typeInstance.Name)
                            '####################################################
                            '#############################################################

                            '################################################
                            For Each p As ClsExportItem In Typob.Parameter
                                ' Type-level values fill only the slot selected by strSprache, and
                                ' only when it is still empty, so existing translations are kept.
                                ' New Guid throws on a malformed Guid string, and that ends the
                                ' export through the outer Catch.
                                If strSprache = "deutsch" And p.Sprache = "" Then
                                    p.Sprache = clsTinCommands_.funParameterRead(InsertFamily, (New Guid(p.Guid)))
                                End If
                                If strSprache = "francaise" And p.Sprache1 = "" Then
                                    p.Sprache1 = clsTinCommands_.funParameterRead(InsertFamily, (New Guid(p.Guid)))
                                End If
                                If strSprache = "italiano" And p.Sprache2 = "" Then
                                    p.Sprache2 = clsTinCommands_.funParameterRead(InsertFamily, (New Guid(p.Guid)))
                                End If
                                If strSprache = "english" And p.Sprache3 = "" Then
                                    p.Sprache3 = clsTinCommands_.funParameterRead(InsertFamily, (New Guid(p.Guid)))
                                End If

                            Next
                            ' Family-level values are overwritten for every type that is placed.
                            ' The values from the last matching type are the ones that remain. For
                            ' example, with types A and B, B's readings win.
                            For Each p As ClsExportItem In strFamilyXML.Parameter
                                If strSprache = "deutsch" Then
                                    p.Sprache = clsTinCommands_.funParameterRead(InsertFamily, (New Guid(p.Guid)))
                                End If
                                If strSprache = "francaise" Then
                                    p.Sprache1 = clsTinCommands_.funParameterRead(InsertFamily, (New Guid(p.Guid)))
                                End If
                                If strSprache = "italiano" Then
                                    p.Sprache2 = clsTinCommands_.funParameterRead(InsertFamily, (New Guid(p.Guid)))
                                End If
                                If strSprache = "english" Then
                                    p.Sprache3 = clsTinCommands_.funParameterRead(InsertFamily, (New Guid(p.Guid)))
                                End If
                            Next

                            ' A second transaction deletes the temporary instance once its values
                            ' have been read, so the document is not left holding it.
                            tranData = New Transaction(uidoc.Document)
                            tranData.Start("Delete Family" & typeInstance.Family.Name)
                            uidoc.Document.Delete(InsertFamily.Id)
                            tranData.Commit()
                        End If
                    Next
                End If
                ' The rows come out as the family name, the family parameters, then each type name
                ' followed by that type's parameters. For example, 1 family parameter and 2 types
                ' with 1 parameter each take 1+1+2×(1+1)=6 rows.
                WriteLineExcel(xlSheet, y, strFamilyXML.Name)
                y += 1

                For Each p As ClsExportItem In strFamilyXML.Parameter
                    WriteLineExcel(xlSheet, y, p)
                    y += 1
                Next
                For Each t In strFamilyXML.Typen
                    WriteLineExcel(xlSheet, y, t.Name)
                    y += 1
                    For Each p As ClsExportItem In t.Parameter
                        WriteLineExcel(xlSheet, y, p)
                        y += 1
                    Next
                Next
            Next

            ''******************************************************
            XL.UserControl = True

        Catch ex As Exception
            ' An exception here stops the remaining items. Cursor reset, releasing references and
            ' the completion text below still run, so the label reads as finished even after an
            ' error.
            MsgBox(ex.Message)
        End Try
        '##############################################
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        '##############################################################
        '####################################################
        XL = Nothing
        ' Releasing the references leaves Excel open for the user.
        xlSheet = Nothing
        XLb = Nothing
        '##############################################################
        mywpfTinTranslation.LblFamilyXMLToExcelError.Text = "Export Abgeschlosssen"
        '##############################################################

    End Sub

    ''' <summary>
    ''' Saves the given XmlDocument to the given path. Nothing in this class calls it.
    ''' </summary>
    Private Shared Sub NewMethod(xml_Doc As System.Xml.XmlDocument, strFamilyXML As String)
        xml_Doc.Save(strFamilyXML)
    End Sub

    ''' <summary>
    ''' For each path in LstParaSelect, this writes the type parameters of the family's first
    ''' matching symbol, first those in the text group and then those in the geometry group. It
    ''' loads the family inside a transaction when no symbol of that name exists yet. Each parameter
    ''' becomes one "Para Name" row with its name, type, group and value. lngFehler counts items for
    ''' which no row could be written.
    ''' </summary>
    Private Sub subTranslationArt1(uidoc As UIDocument)
        '#############################################################################
        Dim i As Integer
        Dim x As Integer
        '################################################################################################################
        '################################################################################################################
        Dim XL, XLb, xlSheet
        ' With LstParaSelect empty, the method returns before Excel is started.
        If mywpfTinTranslation.LstParaSelect.Items.Count = 0 Then
            System.Windows.Forms.MessageBox.Show("no Family selected")
            Exit Sub
        End If
        '################################################################################################################
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        '################################################################################################################
        Dim lngFehler As Integer = 0
        '################################################################################################################
        Try
            '####################################################################
            XL = CreateObject("Excel.Application")
            XLb = XL.Workbooks.Add
            xlSheet = XLb.Worksheets(1)
            XL.Visible = True
            '####################################################################
            x = 1
            i = 1
            '####################################################################
            xlSheet.Cells(i, 1).Value = "Art"
            xlSheet.Cells(i, 2).Value = "Name"
            xlSheet.Cells(i, 3).Value = "ParameterType"
            xlSheet.Cells(i, 4).Value = "ParameterGroup"
            xlSheet.Cells(i, 5).Value = "Inhalt"
            i += 1
            '###############################################################################
            For z = 0 To mywpfTinTranslation.LstParaSelect.Items.Count - 1
                ' strParameter stores one parameter per column: row 0 is the name, 1 the parameter
                ' type, 2 the group and 3 the value. ReDim Preserve may only resize the last
                ' dimension, which is why parameters grow along the second one.
                Dim strParameter(,) As String = Nothing
                Dim lngParameteranzahl As Integer = 0
                ' The item is used directly as a path string and is stored in the shared
                ' strRFAName, which the .prb branch below rewrites to the temp copy.
                strRFAName = mywpfTinTranslation.LstParaSelect.Items.Item(z)
                '##############################################################
                i += 1
                xlSheet.Cells(i, 1).Value = "Path Name"
                xlSheet.Range(xlSheet.Cells(i, 2), xlSheet.Cells(i, 5)).Cells.Merge()
                ' Unlike mode 0, this path row shows the .rfa path built from the item.
                xlSheet.Cells(i, 2).Value = Path.GetDirectoryName(strRFAName) & strTrennzeichen & Path.GetFileNameWithoutExtension(strRFAName) & ".rfa"
                i += 1
                '##############################################################
                Dim FamEinfuegen As FamilySymbol = Nothing
                Dim collector As New FilteredElementCollector(uidoc.Document)
                Dim gefunden As Boolean = False
                collector.OfClass(GetType(FamilySymbol))

                For Each typeInstance As FamilySymbol In collector
                    If typeInstance.Family.Name = Path.GetFileNameWithoutExtension(strRFAName) Then
                        ' The group is matched on its enum name in lower case. For example,
                        ' PG_TEXT becomes "pg_text". Text parameters are collected in this pass,
                        ' before the geometry pass, so they always come first in the rows.
                        For Each p As Parameter In typeInstance.Parameters
                            If Not p Is Nothing Then
                                Dim strWert As String = ""
                                Dim blntext As Boolean = False
                                Dim strspalte = p.Definition.ParameterGroup.ToString.ToLower
                                Select Case strspalte
                                    Case "pg_text"
                                        blntext = True
                                End Select
                                If blntext Then
                                    blntext = False
                                    Try
                                        Select Case p.StorageType
                                            Case StorageType.Double
                                                ' Double values use AsValueString, so they carry the
                                                ' document's unit formatting. If it returns Nothing,
                                                ' ToString throws, the Catch swallows it, and the
                                                ' value stays "".
                                                strWert = p.AsValueString.ToString
                                            Case StorageType.String
                                                strWert = p.AsString
                                            Case Else
                                                strWert = p.AsString
                                        End Select
                                    Catch

                                    End Try
                                    ' The array grows by one column for each kept parameter. For
                                    ' example, the third one calls ReDim Preserve (3, 2), which
                                    ' gives columns 0 to 2.
                                    ReDim Preserve strParameter(3, lngParameteranzahl)
                                    strParameter(0, lngParameteranzahl) = p.Definition.Name
                                    strParameter(1, lngParameteranzahl) = p.Definition.ParameterType.ToString
                                    strParameter(2, lngParameteranzahl) = p.Definition.ParameterGroup.ToString
                                    strParameter(3, lngParameteranzahl) = strWert
                                    lngParameteranzahl += 1
                                    gefunden = True
                                End If
                            End If
                        Next
                        '##############################################################
                        For Each p As Parameter In typeInstance.Parameters
                            If Not p Is Nothing Then
                                Dim strWert As String = ""
                                Dim blntext As Boolean = False
                                Dim strspalte = p.Definition.ParameterGroup.ToString.ToLower
                                Select Case strspalte
                                    Case "pg_geometry"
                                        blntext = True
                                End Select
                                If blntext Then
                                    blntext = False
                                    Try
                                        Select Case p.StorageType
                                            Case StorageType.Double
                                                strWert = p.AsValueString.ToString
                                            Case StorageType.String
                                                strWert = p.AsString
                                            Case Else
                                                strWert = p.AsString
                                        End Select
                                    Catch

                                    End Try
                                    ReDim Preserve strParameter(3, lngParameteranzahl)
                                    strParameter(0, lngParameteranzahl) = p.Definition.Name
                                    strParameter(1, lngParameteranzahl) = p.Definition.ParameterType.ToString
                                    strParameter(2, lngParameteranzahl) = p.Definition.ParameterGroup.ToString
                                    strParameter(3, lngParameteranzahl) = strWert
                                    lngParameteranzahl += 1
                                    gefunden = True
                                End If
                            End If
                        Next
                        ' Only the first symbol of the family is read, so families with several
                        ' types list the parameters of one type only.
                        Exit For
                    End If
                Next
                '############################################################
                If Not gefunden Then
                    '#########################################################################
                    Select Case System.IO.Path.GetExtension(strRFAName)
                        ' Only .prb files are copied to the temp folder as .rfa. A copy failure is
                        ' not caught here and ends the whole export through the outer Catch.
                        Case ".prb"
                            System.IO.File.Copy(strRFAName, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strRFAName) & ".rfa", True)
                            '############################################################
                            strRFAName = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strRFAName) & ".rfa"
                    End Select
                    '####################################################################
                    Dim tranData As Transaction = New Transaction(uidoc.Document)
                    tranData.Start("FamilyInsert")
                    '#################################################
                    Dim LoadedFamily As Family = Nothing
                    ' The transaction is committed whether or not the load succeeds. On success,
                    ' the same two group passes run over the newly loaded family's first symbol.
                    Dim successful As Boolean = uidoc.Document.LoadFamily(strRFAName, LoadedFamily)
                    If Not successful Then
                        tranData.Commit()
                    Else
                        '#########################################################
                        'Searching the FamilySymbol Parameter
                        For Each typeInstance As FamilySymbol In collector
                            If typeInstance.Family.Name = Path.GetFileNameWithoutExtension(strRFAName) Then
                                For Each p As Parameter In typeInstance.Parameters
                                    If Not p Is Nothing Then
                                        Dim strWert As String = ""
                                        Dim blntext As Boolean = False
                                        Dim strspalte = p.Definition.ParameterGroup.ToString.ToLower
                                        Select Case strspalte
                                            Case "pg_text"
                                                blntext = True
                                        End Select
                                        If blntext Then
                                            blntext = False
                                            Try
                                                Select Case p.StorageType
                                                    Case StorageType.Double
                                                        strWert = p.AsValueString.ToString
                                                    Case StorageType.String
                                                        strWert = p.AsString
                                                    Case Else
                                                        strWert = p.AsString
                                                End Select
                                            Catch

                                            End Try
                                            ReDim Preserve strParameter(3, lngParameteranzahl)
                                            strParameter(0, lngParameteranzahl) = p.Definition.Name
                                            strParameter(1, lngParameteranzahl) = p.Definition.ParameterType.ToString
                                            strParameter(2, lngParameteranzahl) = p.Definition.ParameterGroup.ToString
                                            strParameter(3, lngParameteranzahl) = strWert
                                            lngParameteranzahl += 1
                                            gefunden = True
                                        End If
                                    End If
                                Next
                                '##############################################################
                                For Each p As Parameter In typeInstance.Parameters
                                    If Not p Is Nothing Then
                                        Dim strWert As String = ""
                                        Dim blntext As Boolean = False
                                        Dim strspalte = p.Definition.ParameterGroup.ToString.ToLower
                                        Select Case strspalte
                                            Case "pg_geometry"
                                                blntext = True
                                        End Select
                                        If blntext Then
                                            blntext = False
                                            Try
                                                Select Case p.StorageType
                                                    Case StorageType.Double
                                                        strWert = p.AsValueString.ToString
                                                    Case StorageType.String
                                                        strWert = p.AsString
                                                    Case Else
                                                        strWert = p.AsString
                                                End Select
                                            Catch

                                            End Try
                                            ReDim Preserve strParameter(3, lngParameteranzahl)
                                            strParameter(0, lngParameteranzahl) = p.Definition.Name
                                            strParameter(1, lngParameteranzahl) = p.Definition.ParameterType.ToString
                                            strParameter(2, lngParameteranzahl) = p.Definition.ParameterGroup.ToString
                                            strParameter(3, lngParameteranzahl) = strWert
                                            lngParameteranzahl += 1
                                            gefunden = True
                                        End If
                                    End If
                                Next
                                Exit For
                            End If
                        Next
                        tranData.Commit()
                    End If
                End If

                ' When no parameter was collected, strParameter is still Nothing and GetUpperBound
                ' throws. The Catch then adds one to lngFehler and the item gets no parameter
                ' rows.
                Try
                    For ii = 0 To strParameter.GetUpperBound(1)
                        i += 1
                        xlSheet.Cells(i, 1).Value = "Para Name"
                        xlSheet.Cells(i, 2).Value = strParameter(0, ii)
                        xlSheet.Cells(i, 3).Value = strParameter(1, ii)
                        xlSheet.Cells(i, 4).Value = strParameter(2, ii)
                        xlSheet.Cells(i, 5).Value = strParameter(3, ii)
                    Next
                Catch
                    lngFehler += 1
                End Try
                ' The extra increment leaves a blank row before the next family's path row.
                i += 1
            Next
            ' The colouring runs after the loop and covers fixed rows 1 to 6 across columns A to
            ' E, whatever those rows happen to contain.
            xlSheet.Range(xlSheet.Cells(1, 1), xlSheet.Cells(1, 5)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Yellow))
            xlSheet.Range(xlSheet.Cells(2, 1), xlSheet.Cells(2, 5)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Yellow))
            xlSheet.Range(xlSheet.Cells(3, 1), xlSheet.Cells(3, 5)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightBlue))
            xlSheet.Range(xlSheet.Cells(4, 1), xlSheet.Cells(4, 5)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightGreen))
            xlSheet.Range(xlSheet.Cells(5, 1), xlSheet.Cells(5, 5)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightGoldenrodYellow))
            xlSheet.Range(xlSheet.Cells(6, 1), xlSheet.Cells(6, 5)).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightSalmon))
            ''******************************************************
            XL.UserControl = True

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        '##############################################
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        '##############################################################
        '####################################################
        XL = Nothing
        xlSheet = Nothing
        XLb = Nothing
        '##############################################################

    End Sub

    ''' <summary>
    ''' Writes one entry to one row: Name in A, the four Sprache slots in B to E, Guid in F and
    ''' TypeName in G. An empty slot is painted pink. In VB, Nothing equals "", so unset slots are
    ''' painted too.
    ''' </summary>
    Private Sub WriteLineExcel(sheet As Object, Row As Integer, Item As ClsExportItem)
        sheet.Cells(Row, 1).Value = Item.Name
        sheet.Cells(Row, 2).Value = Item.Sprache
        If Item.Sprache = "" Then
            sheet.Cells(Row, 2).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
        End If
        sheet.Cells(Row, 3).Value = Item.Sprache1
        If Item.Sprache1 = "" Then
            sheet.Cells(Row, 3).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
        End If
        sheet.Cells(Row, 4).Value = Item.Sprache2
        If Item.Sprache2 = "" Then
            sheet.Cells(Row, 4).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
        End If
        sheet.Cells(Row, 5).Value = Item.Sprache3
        If Item.Sprache3 = "" Then
            sheet.Cells(Row, 5).Interior.Color = (System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.LightPink))
        End If
        sheet.Cells(Row, 6).Value = Item.Guid
        sheet.Cells(Row, 7).Value = Item.TypeName
    End Sub
End Class
