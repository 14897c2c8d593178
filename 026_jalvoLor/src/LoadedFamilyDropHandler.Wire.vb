' Lets the user pick an electrical wire type and starts Revit's interactive placement of it. Wire
' type names from the active document are gathered into the shared array modDeklaration.arrayTyp
' and, when the INI setting allows it, merged with names from the definition and company template
' documents held in modDeklaration. When there are several names, they are sorted and shown in a
' TypeSelectionWindow, and the choice is read back from modDeklaration.strFamiliyTyp after the
' dialog closes. A chosen type that is not in the project is copied in from the first template
' that has it. Before placement is posted, an Idling handler is attached and the shared list of
' added element ids is reset.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Microsoft.VisualBasic
Imports Autodesk.Revit.UI.Selection
Imports TinINI
Imports Autodesk.Revit.Exceptions
Imports Autodesk.Revit.DB.Electrical
Partial Public Class LoadedFamilyDropHandler
    Implements IDropHandler

    ''' <summary>
    ''' Only uidoc is used below; strArt has no effect on the result.
    ''' </summary>
    Public Sub subElektroKabelZeichnen(strArt As String, uidoc As UIDocument)
        Try

            ' Stays Nothing until a project wire type whose name equals the selection is found,
            ' and placement is only requested when it is set.
            Dim eKabeltyp As WireType = Nothing


            ' This project collector is enumerated again after each template copy to look the
            ' chosen type up by name.
            Dim collectorTypTyp As FilteredElementCollector = New FilteredElementCollector(uidoc.Document)
            Dim bolAddValueTyp As Boolean = False
            ' Counts the names written so far, so it is both the next free index and the final
            ' array length. Each ReDim Preserve to icounter grows arrayTyp by exactly one slot.
            Dim icounter As Integer = 0

            Dim newINI As clsINI = New clsINI
            collectorTypTyp.OfClass(GetType(WireType))

            ' The project's own names fill arrayTyp from index 0, replacing whatever earlier calls
            ' left in the shared array.
            For Each ftyp1 As WireType In collectorTypTyp
                ReDim Preserve modDeklaration.arrayTyp(icounter)
                modDeklaration.arrayTyp(icounter) = ftyp1.Name
                icounter += 1
                bolAddValueTyp = True

            Next

            ' Template names are merged only when the browser INI value is "1". Otherwise the list
            ' holds just the project's types.
            If newINI.Browser_Projekt_FromTemplate(modDeklaration.strBrowserLokalINIPath) = "1" Then


                If modDeklaration.DocDefinition IsNot Nothing Then
                    Dim collectorTyp1 As FilteredElementCollector = New FilteredElementCollector(modDeklaration.DocDefinition)
                    collectorTyp1.OfClass(GetType(WireType))

                    Dim boladd As Boolean = False
                    ' With no names collected yet, every template name is taken without a
                    ' duplicate check. Otherwise each name is compared against the whole current
                    ' array first.
                    If icounter = 0 Then
                        For Each ftyp As WireType In collectorTyp1
                            ReDim Preserve modDeklaration.arrayTyp(icounter)
                            modDeklaration.arrayTyp(icounter) = ftyp.Name
                            icounter += 1
                            bolAddValueTyp = True

                        Next
                    Else

                        ' For example, with ["B","A"] from the project and "A","C" in the
                        ' template, "A" is skipped and "C" is appended, so icounter becomes 3.
                        For Each ftyp As WireType In collectorTyp1
                            For Each item2 As String In modDeklaration.arrayTyp
                                If ftyp.Name = item2 Then
                                    boladd = True
                                    Exit For
                                End If
                            Next

                            If boladd = False Then
                                ReDim Preserve modDeklaration.arrayTyp(icounter)
                                modDeklaration.arrayTyp(icounter) = ftyp.Name
                                icounter += 1
                            End If

                            ' Reset per template type, so a match for one name does not suppress
                            ' the next name.
                            boladd = False
                        Next
                    End If

                End If

                ' The company template is merged the same way, after the definition template, so
                ' names already taken from the project or the definition template are not added
                ' twice.
                If modDeklaration.DocFirmaTemplate IsNot Nothing Then
                    Dim collectorTyp2 As FilteredElementCollector = New FilteredElementCollector(modDeklaration.DocFirmaTemplate)
                    collectorTyp2.OfClass(GetType(WireType))

                    Dim boladd1 As Boolean = False
                    If icounter = 0 Then
                        For Each ftyp1 As WireType In collectorTyp2
                            ReDim Preserve modDeklaration.arrayTyp(icounter)
                            modDeklaration.arrayTyp(icounter) = ftyp1.Name
                            icounter += 1
                            bolAddValueTyp = True

                        Next
                    Else

                        For Each ftyp1 As WireType In collectorTyp2
                            For Each Typ1 As String In modDeklaration.arrayTyp
                                If ftyp1.Name = Typ1 Then
                                    boladd1 = True
                                    Exit For
                                End If
                            Next

                            If boladd1 = False Then
                                ReDim Preserve modDeklaration.arrayTyp(icounter)
                                modDeklaration.arrayTyp(icounter) = ftyp1.Name
                                icounter += 1

                            End If


                            boladd1 = False
                        Next
                    End If

                End If

            End If

            'Loop All Types in Array Sort and start Dialog
            If bolAddValueTyp = True Then
                ' With more than one name the user must choose. The earlier example sorts to
                ' ["A","B","C"] and opens the dialog.
                If modDeklaration.arrayTyp.Length > 1 Then
                    Array.Sort(modDeklaration.arrayTyp)
                    ' Cleared before the dialog, so an empty value afterwards means the dialog
                    ' closed without a choice and the method ends.
                    modDeklaration.strFamiliyTyp = ""

                    modFenster.mywpfTinTyp = New TypeSelectionWindow
                    ' The cursor position is divided by the stored display scale factors, so the
                    ' window opens at the mouse pointer.
                    modFenster.mywpfTinTyp.Left = System.Windows.Forms.Cursor.Position.X / modDeklaration.dblDisplayScallX
                    modFenster.mywpfTinTyp.Top = System.Windows.Forms.Cursor.Position.Y / modDeklaration.dblDisplayScallY
                    modFenster.mywpfTinTyp.ShowDialog()
                    'Werte aus TinStyle beziehen
                    If modDeklaration.strFamiliyTyp = "" Then
                        Exit Sub
                    End If
                Else
                    ' A single candidate is used directly, without showing the dialog.
                    modDeklaration.strFamiliyTyp = modDeklaration.arrayTyp(0)
                End If

                'Get Choose Type in Project
                For Each tmptyp1 As WireType In collectorTypTyp
                    If tmptyp1.Name = modDeklaration.strFamiliyTyp Then
                        eKabeltyp = tmptyp1
                        Exit For
                    End If
                Next

                'Add Type if not in Project
                If eKabeltyp Is Nothing Then

                    'Daten aus Template
                    If modDeklaration.DocDefinition IsNot Nothing Then
                        Dim collectorTyp1 As FilteredElementCollector = New FilteredElementCollector(modDeklaration.DocDefinition)
                        collectorTyp1.OfClass(GetType(WireType))

                        Dim itemamount As Integer = 0

                        ' itemamount runs in step with the loop, so ElementAt(itemamount) fetches
                        ' the same element that matched by name.
                        For Each etmptyp1 As WireType In collectorTyp1
                            If etmptyp1.Name = modDeklaration.strFamiliyTyp Then

                                Dim itemArray As Element = collectorTyp1.ElementAt(itemamount)

                                Dim famColWall3 As FilteredElementCollector = New FilteredElementCollector(modDeklaration.DocDefinition)

                                ' The id collection comes from ToElementIds and is then emptied,
                                ' so it is reused to hold only the one matching type id.
                                Dim elementwalllistWall3 As ICollection(Of ElementId) = famColWall3.OfClass(GetType(WireType)).ToElementIds

                                ' für die Ansicht relevante Element-Ids in eine Liste schreiben
                                elementwalllistWall3.Clear()


                                elementwalllistWall3.Add(collectorTyp1.ElementAt(itemamount).Id)

                                ' The transaction is opened on the active document and committed
                                ' even when the copy throws, because the exception is caught and
                                ' only reported.
                                Dim coTrans02 As Transaction = New Transaction(uidoc.Document, "Insert CopyCoduitType")
                                coTrans02.Start()

                                Try
                                    Dim copypaste As New CopyPasteOptions
                                    ' CustomCopyHandler decides what happens when a copied type
                                    ' name already exists in the target document.
                                    copypaste.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                    ' elementwalllistWall3 contains all types that should be copied
                                    ElementTransformUtils.CopyElements(modDeklaration.DocDefinition, elementwalllistWall3, modDeklaration.rap_Document, Transform.Identity, copypaste)

                                Catch ex As Exception

                                    MsgBox(ex.Message)
                                End Try

                                coTrans02.Commit()


                                ' Only the first matching type is copied.
                                Exit For

                            End If

                            itemamount = itemamount + 1

                        Next

                        ' Looks the name up again in the project after the copy, so eKabeltyp
                        ' points at the element that now exists there.
                        For Each tmptyp1 As WireType In collectorTypTyp
                            If tmptyp1.Name = modDeklaration.strFamiliyTyp Then
                                eKabeltyp = tmptyp1
                                Exit For
                            End If
                        Next

                    End If

                End If

                ' Reached only when the definition template was missing or the copy did not yield
                ' a project type. The company template is then tried in the same way.
                If eKabeltyp Is Nothing Then

                    'Daten aus Template
                    If modDeklaration.DocFirmaTemplate IsNot Nothing Then
                        Dim collectorTyp1 As FilteredElementCollector = New FilteredElementCollector(modDeklaration.DocFirmaTemplate)
                        collectorTyp1.OfClass(GetType(WireType))


                        Dim itemamount As Integer = 0
                        For Each etmptyp1 As WireType In collectorTyp1
                            If etmptyp1.Name = modDeklaration.strFamiliyTyp Then

                                Dim itemArray As Element = collectorTyp1.ElementAt(itemamount)

                                Dim famColWall3 As FilteredElementCollector = New FilteredElementCollector(modDeklaration.DocFirmaTemplate)

                                Dim elementwalllistWall3 As ICollection(Of ElementId) = famColWall3.OfClass(GetType(WireType)).ToElementIds

                                ' für die Ansicht relevante Element-Ids in eine Liste schreiben
                                elementwalllistWall3.Clear()


                                elementwalllistWall3.Add(collectorTyp1.ElementAt(itemamount).Id)

                                Dim coTrans02 As Transaction = New Transaction(uidoc.Document, "Insert CopyCoduitType")
                                coTrans02.Start()

                                Try
                                    Dim copypaste As New CopyPasteOptions
                                    copypaste.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                    ' elementwalllistWall3 contains all types that should be copied
                                    ElementTransformUtils.CopyElements(modDeklaration.DocFirmaTemplate, elementwalllistWall3, modDeklaration.rap_Document, Transform.Identity, copypaste)

                                Catch ex As Exception

                                    MsgBox(ex.Message)
                                End Try

                                coTrans02.Commit()


                                Exit For

                            End If

                            itemamount = itemamount + 1

                        Next

                        For Each tmptyp1 As WireType In collectorTypTyp
                            If tmptyp1.Name = modDeklaration.strFamiliyTyp Then
                                eKabeltyp = tmptyp1
                                Exit For
                            End If
                        Next

                    End If

                End If


                If (eKabeltyp IsNot Nothing) Then

                    Try
                        ' The Idling handler is attached before the placement request, and
                        ' _added_element_ids is cleared so it only collects elements from this
                        ' placement.
                        AddHandler uidoc.Application.Idling, AddressOf OnIdling
                        modDeklaration._added_element_ids.Clear()
                        ' Marks that the running placement is a wire, for code that runs after
                        ' placement.
                        bolWireInserting = True
                        uidoc.PostRequestForElementTypePlacement(eKabeltyp)

                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try


                Else
                    ' Shown when no type with the chosen name could be found in the project or
                    ' brought in from a template.
                    MsgBox(strDialog3)
                End If


            Else
                ' Reached when no names were collected from any source. Placement of the project's
                ' first wire type is then requested directly, without the Idling handler or the
                ' flag set above.
                eKabeltyp = collectorTypTyp.FirstElement()
                If eKabeltyp IsNot Nothing Then
                    uidoc.PostRequestForElementTypePlacement(eKabeltyp)
                Else
                    MsgBox(strDialog3)
                End If
            End If




        Catch ex As Exception
            ' Any unexpected failure in the collection, dialog or copy steps is shown to the user
            ' instead of being passed to Revit.
            MsgBox(ex.Message)
        End Try
    End Sub


End Class
