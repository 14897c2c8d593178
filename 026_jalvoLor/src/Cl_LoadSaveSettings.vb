' Brings a chosen mechanical system type or wall type into the working document, and collects the
' rooms and spaces of a document. subSystemeMechanic and subSystemWall follow one pattern. A key
' picks a list of type names from shared fields, and the user chooses one name in
' TypeSelectionWindow when the list has several. The type is then looked up by name in the active
' document, then in DocDefinition, then in DocFirmaTemplate, and it is copied over from the first
' source that has it. subGetAllRooms refills the shared m_rooms and m_meprooms lists,
' RoomSelectionFilter limits picking to rooms and spaces, and CustomCopyHandler settles type name
' clashes during the copies.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.ApplicationServices
Imports TinINI 
Imports tinCommands.modCreateDirectory
Partial Public Class LoadedFamilyDropHandler
    Implements IDropHandler

    ''' <summary>
    ''' Resolves a mechanical system type by name and, once found or copied in, shows strDialog10;
    ''' it does not start any placement. Every failure ends in a message box rather than an
    ''' exception to the caller.
    ''' </summary>
    Sub subSystemeMechanic(ByVal strArt As String, ByVal uidoc As UIDocument)
        Try
            Dim activeSystemType As MechanicalSystemType = Nothing
            Dim collector As New FilteredElementCollector(uidoc.Document)
            collector.OfClass(GetType(MechanicalSystemType))

            Dim Exist As Boolean = False
            Dim Copied As Boolean = False
            '----------------------------------------------------------------------------
            'Dokumenttyp auswählen
            arrayTyp = Nothing

            ' Any key other than these three leaves arrayTyp as Nothing, which leads to the
            ' strDialog11 message below. "W-Ar" selects the wall list even here.
            Select Case strArt
                Case "S-ALLE"
                    arrayTyp = arrayTypSystemListAlle
                Case "S-Lu"
                    arrayTyp = arrayTypSystemListLu
                Case "W-Ar"
                    arrayTyp = arrayTypWallListAr
            End Select
            If Not (arrayTyp Is Nothing) Then
                'Revit Standard
                If arrayTyp.Length > 1 Then
                    ' Sorts in place; because arrayTyp refers to the shared list, the shared list
                    ' itself is reordered too.
                    Array.Sort(Of Object)(arrayTyp)
                    strFamiliyTyp = ""
                    mywpfTinTyp = New TypeSelectionWindow
                    ' Divides the cursor's pixel position by the stored display scale factors so
                    ' the window opens at the cursor, e.g. X = 1500 with a factor of 1.5 gives
                    ' Left = 1000.
                    mywpfTinTyp.Left = Windows.Forms.Cursor.Position.X / dblDisplayScallX
                    mywpfTinTyp.Top = Windows.Forms.Cursor.Position.Y / dblDisplayScallY
                    mywpfTinTyp.ShowDialog()
                    ' The window is expected to fill strFamiliyTyp; it was cleared just before, so
                    ' an empty value means nothing was chosen and the method ends quietly.
                    If strFamiliyTyp = "" Then
                        Exit Sub
                    End If
                Else
                    ' With exactly one name there is no dialog. An empty list makes this index
                    ' throw, which the outer Catch reports.
                    strFamiliyTyp = arrayTyp(0)
                End If
                'System wechseln
                '-------------------------------------------------------------------
                'Element in Dokument suchen
                For Each tempSystem As MechanicalSystemType In collector
                    ' Name comparison is exact and case-sensitive; the first matching type wins.
                    If tempSystem.Name = strFamiliyTyp Then
                        activeSystemType = tempSystem
                        Exit For
                    End If
                Next
                ' Only when the active document lacks the type is the definition document
                ' searched.
                If activeSystemType Is Nothing Then
                    'in der Definition
                    If Not (DocDefinition Is Nothing) Then
                        collector = New FilteredElementCollector(DocDefinition)
                        collector.OfClass(GetType(MechanicalSystemType))

                        ' i counts loop passes so that collector.ElementAt(i) addresses the same
                        ' element as tempSystem.
                        Dim i As Integer = 0

                        For Each tempSystem As MechanicalSystemType In collector
                            If tempSystem.Name = strFamiliyTyp Then
                                Dim tempElement As Element = collector.ElementAt(i)
                                Dim myCollectorCopy As New FilteredElementCollector(DocDefinition)
                                ' The id list is taken from a fresh collector and then cleared, so
                                ' it ends up holding only the matched type's id.
                                Dim CopyList As ICollection(Of ElementId) = myCollectorCopy.OfClass(GetType(MechanicalSystemType)).ToElementIds()
                                CopyList.Clear()
                                CopyList.Add(collector.ElementAt(i).Id)
                                Dim tran4 As New Transaction(uidoc.Document, "Insert CopyBauteilliste")
                                tran4.Start()
                                Try
                                    Dim cppo As New CopyPasteOptions
                                    ' On a name clash the copy keeps the type already in the
                                    ' target document (see CustomCopyHandler).
                                    cppo.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                    ' Copies into rap_Document with the identity transform, since
                                    ' a type has no geometry to move.
                                    ElementTransformUtils.CopyElements(DocDefinition, CopyList, rap_Document, Transform.Identity, cppo)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                    ' A failed copy is rolled back and the whole method ends, so
                                    ' the template is not tried as a fallback.
                                    tran4.RollBack()
                                    Exit Sub
                                End Try
                                tran4.Commit()
                                Exist = True
                                ' activeSystemType keeps the element from the source document, not
                                ' the copy.
                                activeSystemType = tempSystem
                                Exit For
                            End If
                            i = i + 1
                        Next
                    End If
                End If

                'in der Standartvorlage


                If activeSystemType Is Nothing Then
                    ' The company template is the last source, searched only when neither earlier
                    ' search found the name; it uses the same copy steps as above.
                    If Not (DocFirmaTemplate Is Nothing) Then
                        collector = New FilteredElementCollector(DocFirmaTemplate)
                        collector.OfClass(GetType(MechanicalSystemType))

                        Dim i As Integer = 0
                        For Each tempSystem As MechanicalSystemType In collector
                            If tempSystem.Name = strFamiliyTyp Then
                                Dim tempElement As Element = collector.ElementAt(i)
                                Dim myCollectorCopy As New FilteredElementCollector(DocFirmaTemplate)
                                Dim CopyList As ICollection(Of ElementId) = myCollectorCopy.OfClass(GetType(MechanicalSystemType)).ToElementIds()
                                CopyList.Clear()
                                CopyList.Add(collector.ElementAt(i).Id)
                                Dim tran4 As New Transaction(uidoc.Document, "Insert CopyBauteilliste")
                                tran4.Start()
                                Try
                                    Dim cppo As New CopyPasteOptions
                                    cppo.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                    ElementTransformUtils.CopyElements(DocFirmaTemplate, CopyList, rap_Document, Transform.Identity, cppo)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                    tran4.RollBack()
                                    Exit Sub
                                End Try
                                tran4.Commit()
                                Copied = True
                                activeSystemType = tempSystem
                                Exit For
                            End If
                            i = i + 1
                        Next
                    End If
                End If
                ' If no source had the name, nothing is shown.
                If Not (activeSystemType Is Nothing) Then
                    Dim Txt As String = strDialog10
                    MsgBox(Txt)
                End If
            Else
                ' Reached when the key matched no list.
                Dim Txt As String = strDialog11
                MsgBox(Txt)
                Exit Sub
            End If

        Catch ex As Exception
            ' Catches anything not handled above, including errors from the dialog or the
            ' collectors.
            MsgBox(ex.Message)
        End Try
    End Sub
    '****************************************************************

    '**************************************
    Sub subSystemWall(ByVal strArt As String, ByVal uidoc As UIDocument)
        ' Same search-and-copy order as subSystemeMechanic, but for wall types. A found type is
        ' handed to Revit for placement, so the user goes on to draw walls of that type.
        Try

            Dim activeWallType As WallType = Nothing
            Dim collector As New FilteredElementCollector(uidoc.Document)
            collector.OfClass(GetType(WallType))

            Dim Exist As Boolean = False
            Dim Copied As Boolean = False
            '----------------------------------------------------------------------------
            'Dokumenttyp auswählen
            arrayTyp = Nothing
            ' Only "W-Ar" yields a list; any other key shows strDialog11.
            Select Case strArt
                Case "W-Ar"
                    arrayTyp = arrayTypWallListAr
            End Select
            If Not (arrayTyp Is Nothing) Then
                'Revit Standard
                If arrayTyp.Length > 1 Then
                    ' Sorting reorders the shared arrayTypWallListAr, as arrayTyp refers to it.
                    Array.Sort(Of Object)(arrayTyp)
                    strFamiliyTyp = ""
                    mywpfTinTyp = New TypeSelectionWindow
                    mywpfTinTyp.Left = Windows.Forms.Cursor.Position.X / dblDisplayScallX
                    mywpfTinTyp.Top = Windows.Forms.Cursor.Position.Y / dblDisplayScallY
                    mywpfTinTyp.ShowDialog()
                    ' An empty name after the dialog means the choice was cancelled.
                    If strFamiliyTyp = "" Then
                        Exit Sub
                    End If
                Else
                    strFamiliyTyp = arrayTyp(0)
                End If
                'System wechseln
                '-------------------------------------------------------------------
                'Element in Dokument suchen
                For Each temptyp As WallType In collector
                    If temptyp.Name = strFamiliyTyp Then
                        activeWallType = temptyp
                        Exit For
                    End If
                Next
                ' The definition document is consulted only when the active document has no wall
                ' type of that name.
                If activeWallType Is Nothing Then
                    'in der Definition
                    If Not (DocDefinition Is Nothing) Then
                        Dim collectorDefinition As New FilteredElementCollector(DocDefinition)
                        collectorDefinition.OfClass(GetType(WallType))

                        Dim i As Integer = 0

                        ' i tracks the loop position so collectorDefinition.ElementAt(i) is the
                        ' matched wall type, whose id becomes the single entry of CopyList.
                        For Each temptyp As WallType In collectorDefinition
                            If temptyp.Name = strFamiliyTyp Then
                                Dim myCollectorCopy As New FilteredElementCollector(DocDefinition)
                                Dim CopyList As ICollection(Of ElementId) = myCollectorCopy.OfClass(GetType(WallType)).ToElementIds()
                                CopyList.Clear()
                                CopyList.Add(collectorDefinition.ElementAt(i).Id)
                                Dim tran4 As New Transaction(uidoc.Document, "Insert Wall")
                                tran4.Start()
                                Try
                                    Dim cppo As New CopyPasteOptions
                                    cppo.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                    ElementTransformUtils.CopyElements(DocDefinition, CopyList, rap_Document, Transform.Identity, cppo)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                    tran4.RollBack()
                                    ' On failure the transaction is rolled back and the method
                                    ' returns without trying the template.
                                    Exit Sub
                                End Try
                                tran4.Commit()
                                Exist = True
                                activeWallType = temptyp
                                Exit For
                            End If
                            i = i + 1
                        Next

                        'in der Sel übertragen
                        For Each tempSystem2 As WallType In collector
                            If tempSystem2.Name = strFamiliyTyp Then
                                activeWallType = tempSystem2
                                Exit For
                            End If
                        Next
                    End If
                End If
                'in der Standartvorlage
                If activeWallType Is Nothing Then
                    ' Runs only when the definition gave no result; it repeats the copy and the
                    ' re-lookup against the company template.
                    If Not (DocFirmaTemplate Is Nothing) Then
                        Dim collectorTemplate As New FilteredElementCollector(DocFirmaTemplate)
                        collectorTemplate.OfClass(GetType(WallType))

                        Dim i As Integer = 0
                        For Each temptyp As WallType In collectorTemplate
                            If temptyp.Name = strFamiliyTyp Then
                                Dim tempElement As Element = collectorTemplate.ElementAt(i)
                                Dim myCollectorCopy As New FilteredElementCollector(DocFirmaTemplate)
                                Dim CopyList As ICollection(Of ElementId) = myCollectorCopy.OfClass(GetType(WallType)).ToElementIds()
                                CopyList.Clear()
                                CopyList.Add(collectorTemplate.ElementAt(i).Id)
                                Dim tran4 As New Transaction(uidoc.Document, "Insert Wall")
                                tran4.Start()
                                Try
                                    Dim cppo As New CopyPasteOptions
                                    cppo.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                    ElementTransformUtils.CopyElements(DocFirmaTemplate, CopyList, rap_Document, Transform.Identity, cppo)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                    tran4.RollBack()
                                    Exit Sub
                                End Try
                                tran4.Commit()
                                Copied = True
                                activeWallType = temptyp
                                Exit For
                            End If
                            i = i + 1
                        Next

                        'in der Sel übertragen
                        For Each tempSystem2 As WallType In collector
                            If tempSystem2.Name = strFamiliyTyp Then
                                activeWallType = tempSystem2
                                Exit For
                            End If
                        Next
                    End If
                End If
                If Not (activeWallType Is Nothing) Then
                    ' Starts Revit's interactive placement for this type; the method returns
                    ' before the user places anything.
                    uidoc.PostRequestForElementTypePlacement(activeWallType)
                End If
            Else
                ' Shown when the key maps to no list.
                Dim Txt As String = strDialog11
                MsgBox(Txt)
                Exit Sub
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds m_meprooms with every Space and m_rooms with every Room in activeDoc; earlier
    ''' contents are dropped first.
    ''' </summary>
    Sub subGetAllRooms(ByVal activeDoc As Document)


        Try
            ' If clearing throws, for example when a list was never created, a message is shown
            ' and neither list is filled.
            m_rooms.Clear()
            m_meprooms.Clear()
        Catch ex As System.Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
        'Bisherige Räume werden gelöscht und es werden die Räume Neu bestimmt

        'Liste Mechanik Räume
        Dim Filter As New SpaceFilter
        Dim CollectorSel As FilteredElementCollector
        Dim gwElement2 As Element

        Dim myFilterMEP As New SpaceFilter
        CollectorSel = New FilteredElementCollector(activeDoc)
        ' SpaceFilter passes only MEP spaces, so each cast to Space below holds.
        CollectorSel.WherePasses(myFilterMEP)

        Dim colref As IEnumerator
        ' Walks the collector with a plain enumerator and adds each element in collector order.
        colref = CollectorSel.GetElementIterator
        Do While (colref.MoveNext)
            gwElement2 = colref.Current
            m_meprooms.Add(CType(gwElement2, Space))
        Loop
        'Architektr
        Dim myFilterArch As New RoomFilter
        ' A fresh collector is needed for the second filter, because WherePasses adds to a
        ' collector's existing filters.
        CollectorSel = New FilteredElementCollector(activeDoc)
        CollectorSel.WherePasses(myFilterArch)

        colref = CollectorSel.GetElementIterator
        Do While (colref.MoveNext)
            gwElement2 = colref.Current
            ' RoomFilter passes only architectural rooms, so the cast to Room holds.
            m_rooms.Add(CType(gwElement2, Room))
        Loop
    End Sub

End Class

''' <summary>
''' Selection filter that lets the user pick only rooms and spaces.
''' </summary>
Friend Class RoomSelectionFilter
    Implements Autodesk.Revit.UI.Selection.ISelectionFilter
    ''' <summary>
    ''' Returns True for a Room or a Space and False for every other element.
    ''' </summary>
    Private Function AllowElement(elem As Element) As Boolean Implements Selection.ISelectionFilter.AllowElement
        If TypeOf elem Is Room Then
            Return TypeOf elem Is Room
        End If
        If TypeOf elem Is Space Then
            Return TypeOf elem Is Space
        End If
        Return False
    End Function
    ''' <summary>
    ''' Every reference is accepted, so elements are filtered only by AllowElement.
    ''' </summary>
    Private Function AllowReference(reference As Reference, position As XYZ) As Boolean Implements Selection.ISelectionFilter.AllowReference
        Return True
    End Function
End Class

''' <summary>
''' Used in the copies above: when a copied type's name already exists in the target document,
''' OnDuplicateTypeNamesFound answers UseDestinationTypes, so the existing type is kept instead of
''' adding a renamed duplicate.
''' </summary>
Public Class CustomCopyHandler
    Implements Autodesk.Revit.DB.IDuplicateTypeNamesHandler

    Public Function OnDuplicateTypeNamesFound(ByVal args As Autodesk.Revit.DB.DuplicateTypeNamesHandlerArgs) As Autodesk.Revit.DB.DuplicateTypeAction Implements Autodesk.Revit.DB.IDuplicateTypeNamesHandler.OnDuplicateTypeNamesFound
        Return DuplicateTypeAction.UseDestinationTypes
    End Function


End Class
