' Handles a drop into a Revit document by branching on the shared command string strDragCommands.
' Most commands pass the UIDocument and a fixed code to a drawing, list, system or wall routine.
' The "Family" command reads a per-language family name from an XML file stored beside the .rfa,
' and loads the family through a temp copy when the document has no type of it. During that load
' it writes type names and parameter values taken from the XML, then asks the user for a type if
' needed and posts a placement request. Results and settings pass through shared fields such as
' strRFAName, strSprache, arrayTyp, strFamiliyTyp and the bol... flags, which are set before
' placement starts and alongside adding OnIdling to the Idling event.
Imports System.Windows.Forms
Imports System.IO
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Selection
Imports System.Xml

Imports TinINI


Partial Public Class LoadedFamilyDropHandler
    Implements IDropHandler

    ''' <summary>
    ''' Revit calls this through IDropHandler after a drag-and-drop; the work is chosen only by
    ''' strDragCommands.
    ''' </summary>
    Public Sub Execute(uidoc As UIDocument, data As Object) Implements IDropHandler.Execute


        ' Becomes True once at least one type of the target family is found or loaded, and it
        ' gates the whole placement section.
        Dim status As Boolean = False
        Dim tiXML As New clsXML


        ' Next free index in arrayTyp, shared by the search loop and the post-load loop.
        Dim x As Integer = 0
        Dim strCommands As String = strDragCommands


        Select Case strCommands

            ' Each electrical pipe command passes a short kind code; the tray, cable, duct,
            ' heating and sanitary commands below follow the same pattern with their own routines.
            Case "R-EL-LD"

                subElektroRohrZeichnen("LD", uidoc)

            Case "R-EL-LB"

                subElektroRohrZeichnen("LB", uidoc)

            Case "R-EL-LW"

                subElektroRohrZeichnen("LW", uidoc)

            Case "R-EL-LHD"

                subElektroRohrZeichnen("LHD", uidoc)

            Case "R-EL-LHB"

                subElektroRohrZeichnen("LHB", uidoc)

            Case "R-EL-ER"

                subElektroRohrZeichnen("ER", uidoc)

            Case "R-EL-TRASSE"

                subElektroTrasseZeichnen("TR", uidoc)

            Case "R-EL-Kabel"

                subElektroKabelZeichnen("KA", uidoc)



            Case "R-LU-K"

                subLuftKanalZeichnen("KA", uidoc)


            Case "R-HZ-R"

                subHeizungRohrZeichnen("RO", uidoc)

            Case "R-SA-R"

                subSaniRohrZeichnen("RO", uidoc)


            ' Component-list commands pass their own command string through unchanged.
            Case "B-ALLE"

                subBauteillisten("B-ALLE", uidoc)

            Case "B-Ar"

                subBauteillisten("B-Ar", uidoc)


            Case "B-Hz"

                subBauteillisten("B-Hz", uidoc)

            Case "B-Lu"

                subBauteillisten("B-Lu", uidoc)

            Case "B-Sa"

                subBauteillisten("B-Sa", uidoc)

            Case "B-Gas"

                subBauteillisten("B-Gas", uidoc)

            Case "B-EL"

                subBauteillisten("B-EL", uidoc)

            Case "B-PrjFa"

                subBauteillisten("B-PrjFa", uidoc)


            ' Heating and sanitary systems go to the plumbing routine, while ventilation goes to
            ' the mechanical routine.
            Case "S-Hz"

                subSystemePlumbing("S-Hz", uidoc)

            Case "S-Lu"

                subSystemeMechanic("S-Lu", uidoc)

            Case "S-Sa"

                subSystemePlumbing("S-Sa", uidoc)

            Case "E-AnreihenSelect"

                subElektroAnreihenSelect(uidoc)

            Case "W-Ar"

                subSystemWall("W-Ar", uidoc)

            Case "Family"

                ' Cleared so that types from an earlier drop are not offered again; ReDim Preserve
                ' on Nothing then starts a fresh array.
                arrayTyp = Nothing

                Dim strMetaDatenPath As String
                ' The metadata file sits in the same folder with the same base name, e.g.
                ' C:\Lib\Pipe.rfa gives C:\Lib, strTrennzeichen, then Pipe.xml.
                strMetaDatenPath = Path.GetDirectoryName(strRFAName) & strTrennzeichen & Path.GetFileNameWithoutExtension(strRFAName) & ".xml"


                Dim booMetaDatenExist As Boolean = System.IO.File.Exists(strMetaDatenPath)
                Dim booTranslate As Boolean = False
                Dim myFamilySymbol As Autodesk.Revit.DB.FamilySymbol = Nothing

                Dim collector As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document)

                Dim docXML As System.Xml.XmlDocument = New System.Xml.XmlDocument()
                Dim root As XmlNode
                Dim Die_Node As XmlNodeList
                Dim Die_NodeParameter As XmlNodeList
                Dim DieParameter_Node As XmlNodeList = Nothing

                ' Restricting the collector to FamilySymbol keeps the For Each casts below valid.
                collector.OfClass(GetType(FamilySymbol))
                ' An empty value here afterwards means no translated name was found.
                strRFANameTrans = ""

                If booMetaDatenExist Then


                    ' A translation is used only when the German Name element is filled; the
                    ' languages then map to Name, Name1, Name2 and Name3, and any other strSprache
                    ' leaves the value empty.
                    If tiXML.funXMLWertLesen(strMetaDatenPath, "Family", "Name").Trim <> "" Then

                        Select Case strSprache

                            Case "deutsch"

                                strRFANameTrans = tiXML.funXMLWertLesen(strMetaDatenPath, "Family", "Name").Trim

                            Case "francaise"

                                strRFANameTrans = tiXML.funXMLWertLesen(strMetaDatenPath, "Family", "Name1").Trim

                            Case "italiano"

                                strRFANameTrans = tiXML.funXMLWertLesen(strMetaDatenPath, "Family", "Name2").Trim

                            Case "english"

                                strRFANameTrans = tiXML.funXMLWertLesen(strMetaDatenPath, "Family", "Name3").Trim

                        End Select
                    End If

                End If

                ' Without a translation the full .rfa path is used, so only its base name matters
                ' in the comparisons below.
                If strRFANameTrans = "" Then
                    strRFANameTrans = strRFAName
                Else
                    booTranslate = True
                End If


                For Each myType As Autodesk.Revit.DB.FamilySymbol In collector

                    ' Families are matched by file base name, e.g. a translation of "Ventil"
                    ' matches family "Ventil", while untranslated C:\Lib\Pipe.rfa matches "Pipe".
                    If myType.Family.Name = Path.GetFileNameWithoutExtension(strRFANameTrans) Then
                        ReDim Preserve arrayTyp(x)
                        arrayTyp(x) = myType.Name
                        x = x + 1
                        status = True
                    End If

                Next


                ' Loading happens only when the document has no type of this family yet.
                If status = False Then

                    ' Revit names a loaded family after its file, so the .rfa is copied under the
                    ' translated name into Temp\PRB, overwriting any earlier copy; if the copy
                    ' fails, a message is shown and the drop ends before any transaction starts.
                    Try
                        If booTranslate Then

                            System.IO.File.Copy(strRFAName, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & Path.GetFileNameWithoutExtension(strRFANameTrans) & ".rfa", True)
                            strRFANameTrans = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & Path.GetFileNameWithoutExtension(strRFANameTrans) & ".rfa"

                        Else

                            System.IO.File.Copy(strRFAName, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & Path.GetFileNameWithoutExtension(strRFAName) & ".rfa", True)
                            strRFANameTrans = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & Path.GetFileNameWithoutExtension(strRFAName) & ".rfa"

                        End If
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        Return
                    End Try


                    ' Loading the family, renaming types and setting parameters all change the
                    ' document, so they run inside this transaction.
                    Dim t As New Transaction(uidoc.Document)

                    t.Start("FamilyInsert")

                    Try

                        ' Element names for the current language; German and any unlisted language
                        ' use Name and Value.
                        Dim sName As String = "Name"
                        Dim sValue As String = "Value"

                        Select Case strSprache

                            Case "francaise"

                                sName = "Name1"
                                sValue = "Value1"

                            Case "italiano"

                                sName = "Name2"
                                sValue = "Value2"


                            Case "english"

                                sName = "Name3"
                                sValue = "Value3"

                        End Select


                        ' With no metadata file, a skeleton is written with a tinRevit root and a
                        ' Family element with four name slots, and the file base name goes into
                        ' the current language's slot; errors are ignored here.
                        If Not booMetaDatenExist Then

                            Try
                                docXML = New System.Xml.XmlDocument
                                docXML.PrependChild(docXML.CreateXmlDeclaration("1.0", "utf-8", "yes"))

                                ' Root erstellen

                                root = docXML.CreateElement("tinRevit")
                                docXML.AppendChild(root)

                                Dim FT_Node As XmlNode = docXML.CreateElement("Family")

                                FT_Node.AppendChild(docXML.CreateElement("Name"))
                                FT_Node.AppendChild(docXML.CreateElement("Name1"))
                                FT_Node.AppendChild(docXML.CreateElement("Name2"))
                                FT_Node.AppendChild(docXML.CreateElement("Name3"))

                                FT_Node(sName).InnerText = Path.GetFileNameWithoutExtension(strMetaDatenPath)

                                root.AppendChild(FT_Node)

                                docXML.Save(strMetaDatenPath)

                            Catch
                            End Try

                        End If


                        ' Reloaded from disk so root reflects either the existing file or the
                        ' skeleton just saved; if neither can be read, the exception reaches the
                        ' outer handler and its stack trace is shown.
                        docXML.Load(strMetaDatenPath)

                        root = docXML.DocumentElement()


                        Dim fileLadeStatus As Boolean

                        Dim famSymbol As Family = Nothing
                        ' LoadFamily returns False when the family was not loaded, for example
                        ' when a family of that name already exists; in that case the transaction
                        ' is committed with no type added.
                        fileLadeStatus = uidoc.Document.LoadFamily(strRFANameTrans, famSymbol)


                        If fileLadeStatus Then


                            ' Second pass over the same collector, now looking for the types that
                            ' came with the loaded family.
                            For Each myType As Autodesk.Revit.DB.FamilySymbol In collector

                                If myType.Family.Name = Path.GetFileNameWithoutExtension(strRFANameTrans) Then

                                    ' For a new metadata file, each type gets a Typ entry whose ID
                                    ' and current-language name are the Revit type name, and the
                                    ' file is saved after each entry.
                                    If Not booMetaDatenExist Then

                                        Try
                                            Dim Artikel_Node As XmlNode = docXML.CreateElement("Typ")

                                            Artikel_Node.AppendChild(docXML.CreateElement("ID"))
                                            Artikel_Node.AppendChild(docXML.CreateElement("Name"))

                                            Artikel_Node.AppendChild(docXML.CreateElement("Name1"))
                                            Artikel_Node.AppendChild(docXML.CreateElement("Name2"))
                                            Artikel_Node.AppendChild(docXML.CreateElement("Name3"))

                                            Artikel_Node("ID").InnerText = myType.Name
                                            Artikel_Node(sName).InnerText = myType.Name
                                            root.AppendChild(Artikel_Node)

                                            root.AppendChild(Artikel_Node)
                                            docXML.Save(strMetaDatenPath)

                                        Catch
                                        End Try

                                    End If

                                    ' Family-level Parameter entries apply to every type, so the
                                    ' list is rebuilt for each type before its own entries are
                                    ' added.
                                    Die_Node = root.SelectNodes("Typ")
                                    Die_NodeParameter = root.SelectNodes("Parameter")
                                    lstParametersNotFound = New List(Of clsTinCommands_.SetParameters)
                                    Dim intFor As Integer
                                    For intFor = 0 To Die_NodeParameter.Count - 1

                                        ' A Guid value that does not parse throws here, outside
                                        ' the inner Try, and ends the load with the outer message.
                                        lstParametersNotFound.Add(New clsTinCommands_.SetParameters() With {.GUID = New Guid(Die_NodeParameter(intFor)("Guid").InnerText), .Name = Die_NodeParameter(intFor)("Name").InnerText, .Value = Die_NodeParameter(intFor)(sValue).InnerText})
                                    Next


                                    Try
                                        For intFor = 0 To Die_Node.Count - 1

                                            ' Entries without an ID get one copied from Name, so
                                            ' later drops can still match them after the type is
                                            ' renamed.
                                            If Die_Node(intFor)("ID") Is Nothing Then

                                                Die_Node(intFor).PrependChild(docXML.CreateElement("ID")).InnerText = Die_Node(intFor)("Name").InnerText


                                                docXML.Save(strMetaDatenPath)

                                            End If


                                            ' Matching uses the ID, which holds the original type
                                            ' name, not the translated name that the type may
                                            ' already carry.
                                            If myType.Name = Die_Node(intFor)("ID").InnerText Then

                                                DieParameter_Node = Die_Node(intFor).SelectNodes("Parameter")

                                                Try
                                                    ' The type is renamed only when the language slot is
                                                    ' filled; failures such as a name already in use are
                                                    ' ignored.
                                                    If Die_Node(intFor)(sName).InnerText <> "" Then
                                                        myType.Name = Die_Node(intFor)(sName).InnerText
                                                    End If

                                                Catch
                                                End Try

                                                Dim intParameterFor As Integer
                                                For intParameterFor = 0 To DieParameter_Node.Count - 1

                                                    Try


                                                        ' Type-level parameters are appended after the
                                                        ' family-level ones, and a malformed entry is
                                                        ' skipped on its own.
                                                        lstParametersNotFound.Add(New clsTinCommands_.SetParameters() With {.GUID = New Guid(DieParameter_Node(intParameterFor)("Guid").InnerText), .Name = DieParameter_Node(intParameterFor)("Name").InnerText, .Value = DieParameter_Node(intParameterFor)(sValue).InnerText})

                                                    Catch ex As Exception
                                                    End Try
                                                Next


                                            End If
                                        Next
                                        ' funSetParameters receives the document, the type and the
                                        ' collected list, and its return value replaces the list.
                                        lstParametersNotFound = clsTinCommands_.funSetParameters(uidoc.Document, myType, lstParametersNotFound)

                                        ' Stores the type name after any rename, so the selection
                                        ' and lookup below use the current name.
                                        ReDim Preserve arrayTyp(x)
                                        arrayTyp(x) = myType.Name
                                        x = x + 1
                                        status = True

                                    Catch
                                    End Try
                                    ' Set even when the parameter step threw, because the family
                                    ' itself was loaded.
                                    status = True

                                End If
                            Next

                            t.Commit()

                        Else
                            t.Commit()
                        End If

                    Catch ex As Exception
                        MsgBox(ex.StackTrace)
                    End Try

                    Try
                        t.Commit()
                    Catch ex As Exception
                    End Try


                End If

                ' load family type ----------

                If status = True Then

                    ' 0 means plain placement, 1 means curve-based or work-plane-based, and 2
                    ' means work-plane-based with the family parameter read below greater than 0.
                    Dim intPlacementType As Integer = 0

                    Dim TypeParameter As Parameter = Nothing
                    ' The family parameter is looked up by this built-in id, and only its integer
                    ' value is used, in the test for mode 2.
                    Dim myDefinition As Autodesk.Revit.DB.BuiltInParameter = CType(-1012843, Autodesk.Revit.DB.BuiltInParameter)

                    For Each myType As Autodesk.Revit.DB.FamilySymbol In collector
                        If myType.FamilyName = Path.GetFileNameWithoutExtension(strRFANameTrans) Then

                            Try

                                '' find the parameter:
                                TypeParameter = myType.Family.Parameter(myDefinition)

                                '' find the Type              
                                intPlacementType = 0

                                If myType.Family.FamilyPlacementType = FamilyPlacementType.CurveBased Then

                                    intPlacementType = 1

                                End If

                                If myType.Family.FamilyPlacementType = FamilyPlacementType.WorkPlaneBased Then

                                    intPlacementType = 1

                                End If

                                If myType.Family.FamilyPlacementType = FamilyPlacementType.WorkPlaneBased And TypeParameter.AsInteger > 0 Then

                                    intPlacementType = 2

                                End If

                            Catch

                                MsgBox("Error", MsgBoxStyle.OkOnly, Nothing)

                            End Try

                            ' Placement type belongs to the family, so the first matching type is
                            ' enough.
                            Exit For
                        End If

                    Next myType

                    ' After sorting, the alphabetically first type is the default, e.g. {"Typ B",
                    ' "Typ A"} gives "Typ A".
                    Array.Sort(arrayTyp)
                    strFamiliyTyp = arrayTyp(0)
                    strFamilyName = Path.GetFileNameWithoutExtension(strRFANameTrans)


                    ' The selection window is skipped only for a single type with plain placement;
                    ' otherwise it opens with intPaceOnWorkPlaneShow set to the mode, which is
                    ' reset to 0 after ShowDialog returns.
                    If Not (intPlacementType = 0 And arrayTyp.Count = 1) Then


                        '''  myType Platzierung wählen.

                        intPaceOnWorkPlaneShow = intPlacementType
                        subTypeSelectionShow()
                        intPaceOnWorkPlaneShow = 0


                    End If

                    ' Looks up the symbol by the name now in strFamiliyTyp, which the selection
                    ' window may have changed.
                    For Each myType As Autodesk.Revit.DB.FamilySymbol In collector

                        If myType.FamilyName = Path.GetFileNameWithoutExtension(strRFANameTrans) Then

                            If myType.Name = strFamiliyTyp Then

                                ' Finded the Type              
                                myFamilySymbol = myType
                                Exit For
                            End If

                        End If
                    Next myType

                    ' No type of that name exists in the family, so the user gets strDialog3 and
                    ' nothing is placed.
                    If myFamilySymbol Is Nothing Then

                        MsgBox(strDialog3, MsgBoxStyle.OkOnly, Nothing)


                    Else


                        ' The placement mode comes from the local INI section Vorgaben, and mode 2
                        ' reads the PlacementWithVerticalFace key instead of Placement.
                        If intPlacementType > 0 Then

                            Dim sw As clsINI = New clsINI
                            Dim Placement As String = sw.funIniWertLesen(strBrowserLokalINIPath, "Vorgaben", "Placement")
                            If intPlacementType = 2 Then

                                Placement = sw.funIniWertLesen(strBrowserLokalINIPath, "Vorgaben", "PlacementWithVerticalFace")

                            End If

                            Dim famInstPlacementOpts As Autodesk.Revit.UI.PromptForFamilyInstancePlacementOptions = New PromptForFamilyInstancePlacementOptions()

                            Dim revitUiApplication As Autodesk.Revit.UI.UIApplication = uidoc.Application
                            ' The Idling handler is added and _added_element_ids and
                            ' bolFamilyInserting are reset before the request, because
                            ' PostRequestForElementTypePlacement only queues placement, which
                            ' starts after this handler returns.
                            AddHandler revitUiApplication.Idling, AddressOf OnIdling

                            _added_element_ids.Clear()
                            bolFamilyInserting = True


                            ' "PlaceOnFace" and "PlaceOnVerticalFace" each set their own flag, and
                            ' any other value, including an empty key, falls back to work-plane
                            ' placement.
                            Select Case Placement
                                Case "PlaceOnFace"


                                    Try
                                        bolPlaceOnFace = True
                                        uidoc.PostRequestForElementTypePlacement(myFamilySymbol)
                                    Catch
                                    End Try


                                Case "PlaceOnVerticalFace"


                                    Try
                                        bolPaceOnVerticalFace = True
                                        uidoc.PostRequestForElementTypePlacement(myFamilySymbol)
                                    Catch
                                    End Try

                                    bolEscape = False


                                Case Else
                                    Try
                                        bolPaceOnWorkPlane = True
                                        uidoc.PostRequestForElementTypePlacement(myFamilySymbol)
                                    Catch
                                    End Try

                                    bolEscape = False


                            End Select

                        Else
                            ' Plain placement sets no placement flag and shows a message if
                            ' posting the request fails.
                            Try

                                Dim revitUiApplication As Autodesk.Revit.UI.UIApplication = uidoc.Application
                                AddHandler revitUiApplication.Idling, AddressOf OnIdling

                                _added_element_ids.Clear()
                                bolFamilyInserting = True

                                uidoc.PostRequestForElementTypePlacement(myFamilySymbol)

                            Catch ex As Exception
                                MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
                            End Try

                        End If


                        ' For the three family kinds matching these tooltip strings, bolEscape is
                        ' set to True, overriding the False set in the branches above.
                        If strFamilyArt = strToolTip12 Or strFamilyArt = strToolTip6 Or strFamilyArt = strToolTip5 Then
                            bolEscape = True
                        End If

                    End If

                Else
                    ' No type was found and none could be loaded, so the user gets strDialog3.
                    MsgBox(strDialog3, MsgBoxStyle.OkOnly, Nothing)
                End If


        End Select

    End Sub

    ''' <summary>
    ''' Shows the type selection window at the cursor; it sets strFamiliyTyp.
    ''' </summary>
    Private Sub subTypeSelectionShow()
        mywpfTinTyp = New TypeSelectionWindow
        ' Cursor coordinates are divided by the display scale values so that the window's top-left
        ' corner lands at the cursor on scaled displays.
        mywpfTinTyp.Left = System.Windows.Forms.Cursor.Position.X / dblDisplayScallX
        mywpfTinTyp.Top = System.Windows.Forms.Cursor.Position.Y / dblDisplayScallY
        mywpfTinTyp.ShowDialog()
    End Sub

End Class
