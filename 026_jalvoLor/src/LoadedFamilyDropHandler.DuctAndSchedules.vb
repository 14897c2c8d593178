' Lets the user pick a duct type or a schedule by name. The names are gathered from the open
' project and, where configured, from two source documents, DocDefinition and DocFirmaTemplate.
' Both methods fill the shared arrayTyp with candidate names. When there is more than one name, a
' selection window asks for a choice, which is left in strFamiliyTyp. The chosen name is then
' looked up in the project first, then in DocDefinition, then in DocFirmaTemplate, and a match
' found only in a source document is copied into rap_Document inside a transaction. A duct type
' already in the project is posted for placement, while copying one ends the call; a schedule,
' whether found or copied, is opened as the active view.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.UI
Imports System.Windows.Media.Media3D


Partial Class LoadedFamilyDropHandler
    Implements IDropHandler

    '############################################################################################################################################
    Public Sub subLuftKanalZeichnen(ByVal strArt As String,
                                    ByVal uidoc As UIDocument)
        ' Every failure below, including an index error, ends in a message box instead of
        ' propagating to Revit.
        Try
            Dim myLuftkanal As DuctType = Nothing
            Dim myCollector As New FilteredElementCollector(uidoc.Document)
            Dim bWrite As Boolean = False
            Dim intCounter As Integer = 0
            ' Browser_Projekt_FromTemplate read from strBrowserLokalINIPath returning "1" switches
            ' on merging names from the two source documents.
            Dim oINI As New TinINI.clsINI

            myCollector.OfClass(GetType(DuctType))

            ' ReDim Preserve grows arrayTyp by one slot per project duct type, so after n types it
            ' holds exactly n names; bWrite records that at least one name exists.
            For Each element As DuctType In myCollector
                ReDim Preserve arrayTyp(intCounter)
                arrayTyp(intCounter) = element.Name
                intCounter += 1
                bWrite = True
            Next

            If oINI.Browser_Projekt_FromTemplate(strBrowserLokalINIPath) = "1" Then
                '1. Filterung im Projekt von der Definition
                If Not DocDefinition Is Nothing Then

                    Dim myCollectorFa As New FilteredElementCollector(DocDefinition)
                    myCollectorFa.OfClass(GetType(DuctType))
                    Dim isOfClass As Boolean = False

                    ' When the project had no duct types, the source names are taken as they are.
                    ' Otherwise each one is compared with the names gathered so far and appended
                    ' only if new, so the list holds no duplicates. Example: project A, B plus
                    ' definition B, C gives A, B, C.
                    If intCounter = 0 Then
                        For Each elementFa As DuctType In myCollectorFa
                            ReDim Preserve arrayTyp(intCounter)
                            arrayTyp(intCounter) = elementFa.Name
                            intCounter += 1
                            bWrite = True
                        Next

                    Else
                        For Each elementFa As DuctType In myCollectorFa
                            For Each strA As String In arrayTyp
                                If elementFa.Name = strA Then
                                    isOfClass = True
                                    Exit For
                                End If
                            Next
                            If isOfClass = False Then
                                ReDim Preserve arrayTyp(intCounter)
                                arrayTyp(intCounter) = elementFa.Name
                                intCounter += 1
                            End If
                            ' Reset so the next source type starts out unmatched.
                            isOfClass = False
                        Next
                    End If
                End If
                '2. Filterung im Projekt von der Firmentemplate
                If Not DocFirmaTemplate Is Nothing Then

                    ' Same merge as for the definition, now checked against a list that may also
                    ' contain definition names.
                    Dim myCollectorFa As New FilteredElementCollector(DocFirmaTemplate)
                    myCollectorFa.OfClass(GetType(DuctType))
                    Dim isOfClass As Boolean = False

                    If intCounter = 0 Then
                        For Each elementFa As DuctType In myCollectorFa
                            ReDim Preserve arrayTyp(intCounter)
                            arrayTyp(intCounter) = elementFa.Name
                            intCounter += 1
                            bWrite = True
                        Next

                    Else
                        For Each elementFa As DuctType In myCollectorFa
                            For Each strA As String In arrayTyp
                                If elementFa.Name = strA Then
                                    isOfClass = True
                                    Exit For
                                End If
                            Next
                            If isOfClass = False Then
                                ReDim Preserve arrayTyp(intCounter)
                                arrayTyp(intCounter) = elementFa.Name
                                intCounter += 1
                            End If
                            isOfClass = False
                        Next
                    End If
                End If
            End If

            If bWrite Then

                ' With a single candidate there is nothing to choose, so it is taken directly
                ' without a dialog.
                If arrayTyp.Length > 1 Then
                    ' Puts the names in ascending order before the selection window is shown.
                    System.Array.Sort(arrayTyp)

                    ' Cleared first; if it is still empty after the modal dialog closes, no choice
                    ' was made and the method ends.
                    strFamiliyTyp = ""
                    mywpfTinTyp = New TypeSelectionWindow

                    ' Cursor.Position is in screen pixels, and dividing by the display scale gives
                    ' WPF units; for example, 1500 with a factor of 1.5 places the window at Left
                    ' 1000.
                    mywpfTinTyp.Left = Windows.Forms.Cursor.Position.X / dblDisplayScallX
                    mywpfTinTyp.Top = Windows.Forms.Cursor.Position.Y / dblDisplayScallY

                    mywpfTinTyp.ShowDialog()

                    If strFamiliyTyp = "" Then
                        Exit Sub
                    End If
                Else
                    strFamiliyTyp = arrayTyp(0)
                End If

                '1. Pruefen ob Elemente ueberhaupt im Projekt geladen sind
                For Each element As DuctType In myCollector
                    If element.Name = strFamiliyTyp Then
                        myLuftkanal = element
                        Exit For
                    End If
                Next

                '2. Wenn Leer, dann aus Definition laden
                If myLuftkanal Is Nothing Then
                    If Not DocDefinition Is Nothing Then


                        Dim myCollectorFa As New FilteredElementCollector(DocDefinition)
                        myCollectorFa.OfClass(GetType(DuctType))
                        Dim intZaehlerLoesch As Integer = 0

                        ' intZaehlerLoesch follows the loop position in myCollectorFa, so
                        ' ElementAt(intZaehlerLoesch) returns the same element as elementFa.
                        For Each elementFa As DuctType In myCollectorFa

                            If elementFa.Name = strFamiliyTyp Then
                                Dim SuchElement As Element = myCollectorFa.ElementAt(intZaehlerLoesch)
                                Dim copyCollector As New FilteredElementCollector(DocDefinition)
                                ' The id collection comes from a collector and is then emptied,
                                ' leaving a collection that holds only the chosen type's id for
                                ' CopyElements.
                                Dim copyElementIds = copyCollector.OfClass(GetType(DuctType)).ToElementIds
                                copyElementIds.Clear()
                                copyElementIds.Add(myCollectorFa.ElementAt(intZaehlerLoesch).Id)

                                ' Copying into a document needs an open transaction; it is
                                ' committed even when CopyElements failed and its message was
                                ' shown.
                                Dim t As New Transaction(uidoc.Document, "Insert CopyCoduitType")
                                t.Start()

                                Try
                                    ' function to copy element
                                    Dim ddOptions As New CopyPasteOptions
                                    ' Revit consults this handler when a copied type's name
                                    ' clashes with a type already in the target document.
                                    ddOptions.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                    ElementTransformUtils.CopyElements(DocDefinition, copyElementIds, rap_Document, Transform.Identity, ddOptions)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                                t.Commit()

                                ' After a copy the method returns here without posting a placement
                                ' request.
                                Exit Sub
                            End If
                            intZaehlerLoesch += 1
                        Next

                        '2. Pruefen ob Elemente ueberhaupt im Projekt geladen sind
                        For Each element As DuctType In myCollector
                            If element.Name = strFamiliyTyp Then
                                myLuftkanal = element
                                Exit For
                            End If
                        Next
                    End If
                End If

                '3. Wenn Leer, dann aus FirmaTemplate laden
                If myLuftkanal Is Nothing Then
                    If Not DocFirmaTemplate Is Nothing Then


                        Dim myCollectorFa As New FilteredElementCollector(DocFirmaTemplate)
                        myCollectorFa.OfClass(GetType(DuctType))
                        Dim intZaehlerLoesch As Integer = 0

                        For Each elementFa As DuctType In myCollectorFa

                            ' Same lookup and copy as for the definition, using DocFirmaTemplate
                            ' as the source.
                            If elementFa.Name = strFamiliyTyp Then
                                Dim SuchElement As Element = myCollectorFa.ElementAt(intZaehlerLoesch)
                                Dim copyCollector As New FilteredElementCollector(DocFirmaTemplate)
                                Dim copyElementIds = copyCollector.OfClass(GetType(DuctType)).ToElementIds
                                copyElementIds.Clear()
                                copyElementIds.Add(myCollectorFa.ElementAt(intZaehlerLoesch).Id)

                                Dim t As New Transaction(uidoc.Document, "Insert CopyCoduitType")
                                t.Start()

                                Try
                                    ' function to copy element
                                    Dim ddOptions As New CopyPasteOptions
                                    ddOptions.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                    ElementTransformUtils.CopyElements(DocFirmaTemplate, copyElementIds, rap_Document, Transform.Identity, ddOptions)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                                t.Commit()

                                Exit Sub
                            End If
                            intZaehlerLoesch += 1
                        Next

                        '2. Pruefen ob Elemente ueberhaupt im Projekt geladen sind
                        For Each element As DuctType In myCollector
                            If element.Name = strFamiliyTyp Then
                                myLuftkanal = element
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' PostRequestForElementTypePlacement queues placement of the type, which Revit
                ' starts after the command returns; if no type was found, strDialog3 is shown
                ' instead.
                If myLuftkanal IsNot Nothing Then
                    uidoc.PostRequestForElementTypePlacement(myLuftkanal)
                Else
                    MsgBox(strDialog3)
                End If
            Else
                '3. Auswaehlen
                myLuftkanal = myCollector.FirstElement
                If myLuftkanal IsNot Nothing Then uidoc.PostRequestForElementTypePlacement(myLuftkanal) Else MsgBox(strDialog3)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    '############################################################################################################################################
    Public Sub subBauteillisten(strArt As String, uidoc As UIDocument)
        Try
            Dim mySchedule As ViewSchedule = Nothing
            Dim myCollector As New FilteredElementCollector(uidoc.Document)

            myCollector.OfClass(GetType(ViewSchedule))

            ' Cleared first, so an unknown strArt leaves it Nothing and leads to strDialog9.
            arrayTyp = Nothing

            ' Each key selects a prepared list of schedule names. arrayTyp then refers to that
            ' same array, so the Sort below reorders the shared list itself.
            Select Case strArt
                Case "B-ALLE"
                    arrayTyp = arrayTypBauListAlle
                Case "B-Ar"
                    arrayTyp = arrayTypBauListAr
                Case "B-Hz"
                    arrayTyp = arrayTypBauListHz
                Case "B-Lu"
                    arrayTyp = arrayTypBauListLu
                Case "B-Sa"
                    arrayTyp = arrayTypBauListSa
                Case "B-Gas"
                    arrayTyp = arrayTypBauListGa
                Case "B-EL"
                    arrayTyp = arrayTypBauListEl
                Case "B-PrjFa"
                    arrayTyp = arrayTypBauListPrjFa
            End Select

            If Not arrayTyp Is Nothing Then
                ' A list of length zero makes arrayTyp(0) throw, and the outer handler reports
                ' that as a message.
                If arrayTyp.Length > 1 Then
                    System.Array.Sort(arrayTyp)

                    strFamiliyTyp = ""
                    ' The choice is read back from strFamiliyTyp after subTypeSelectionShow
                    ' returns; empty means none was made.
                    subTypeSelectionShow()

                    If strFamiliyTyp = "" Then
                        Exit Sub
                    End If
                Else
                    strFamiliyTyp = arrayTyp(0)
                End If

                '1. Pruefen ob Elemente ueberahupt im Projekt geladen sind
                For Each element As ViewSchedule In myCollector
                    If element.Name = strFamiliyTyp Then

                        mySchedule = element

                        Exit For
                    End If
                Next

                '2. Wenn Leer, dann aus Definition laden
                If mySchedule Is Nothing Then
                    If Not DocDefinition Is Nothing Then
                        ' From here on, myCollector refers to DocDefinition and no longer to the
                        ' project.
                        myCollector = New FilteredElementCollector(DocDefinition)
                        myCollector.OfClass(GetType(ViewSchedule))
                        Dim intZaehlerLoesch As Integer = 0
                        For Each element As ViewSchedule In myCollector
                            If element.Name = strFamiliyTyp Then
                                Dim SuchElement As Element = myCollector.ElementAt(intZaehlerLoesch)
                                Dim copyCollector As New FilteredElementCollector(DocDefinition)
                                Dim copyElementIds = copyCollector.OfClass(GetType(ViewSchedule)).ToElementIds
                                copyElementIds.Clear()
                                copyElementIds.Add(myCollector.ElementAt(intZaehlerLoesch).Id)

                                ' The transaction is opened on uidoc.Document, while the copy
                                ' targets rap_Document.
                                Dim t As New Transaction(uidoc.Document, "Insert CopyBauteilliste")
                                t.Start()

                                Try
                                    ' function to copy element
                                    Dim ddOptions As New CopyPasteOptions
                                    ddOptions.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                    ElementTransformUtils.CopyElements(DocDefinition, copyElementIds, rap_Document, Transform.Identity, ddOptions)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try

                                t.Commit()
                                ' The copy in this document is the result; found, it also keeps
                                ' step 3 from running.
                                mySchedule = New FilteredElementCollector(rap_Document).OfClass(GetType(ViewSchedule)).Cast(Of ViewSchedule).FirstOrDefault(Function(v) v.Name = strFamiliyTyp)
                                Exit For
                            End If
                            intZaehlerLoesch += 1
                        Next
                    End If
                End If

                '3. Wenn Leer, dann aus FirmaTemplate laden
                If mySchedule Is Nothing Then
                    ' Reached when DocDefinition is missing, has no schedule of that name, or the
                    ' lookup after its copy found nothing.
                    If Not DocFirmaTemplate Is Nothing Then
                        myCollector = New FilteredElementCollector(DocFirmaTemplate)
                        myCollector.OfClass(GetType(ViewSchedule))
                        Dim intZaehlerLoesch As Integer = 0
                        For Each element As ViewSchedule In myCollector
                            If element.Name = strFamiliyTyp Then
                                Dim SuchElement As Element = myCollector.ElementAt(intZaehlerLoesch)
                                Dim copyCollector As New FilteredElementCollector(DocFirmaTemplate)
                                Dim copyElementIds = copyCollector.OfClass(GetType(ViewSchedule)).ToElementIds
                                copyElementIds.Clear()
                                copyElementIds.Add(myCollector.ElementAt(intZaehlerLoesch).Id)

                                Dim t As New Transaction(uidoc.Document, "Insert CopyBauteilliste")
                                t.Start()

                                Try
                                    ' function to copy element
                                    Dim ddOptions As New CopyPasteOptions
                                    ddOptions.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                    ElementTransformUtils.CopyElements(DocFirmaTemplate, copyElementIds, rap_Document, Transform.Identity, ddOptions)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try

                                t.Commit()
                                ' As in step 2, the copied schedule is looked up again by name in
                                ' rap_Document so it can be opened below.
                                mySchedule = New FilteredElementCollector(rap_Document).OfClass(GetType(ViewSchedule)).Cast(Of ViewSchedule).FirstOrDefault(Function(v) v.Name = strFamiliyTyp)
                                Exit For
                            End If
                            intZaehlerLoesch += 1
                        Next
                    End If
                End If

                ' RequestViewChange asks Revit to make the schedule the active view; any exception
                ' it raises is swallowed, so a failed switch passes silently.
                If Not mySchedule Is Nothing Then
                    Try
                        uidoc.RequestViewChange(mySchedule)
                    Catch
                    End Try
                End If
            Else
                MsgBox(strDialog9)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
