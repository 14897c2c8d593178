' Lists framing instance counts per type, copies a picked family instance over a grid of rows and
' columns, and finds or copies a piping system type into the active document. The grid copy runs a
' loop around a modal dialog: after each close it reads class-level flags and values
' (bolElAnreihen*, strELAnreihen*, dblELAnreihen*, pickPoint1 to pickPoint4, p14Temp, p23Temp) to
' decide whether to leave, copy or ask again. The sill height of the picked instance is saved
' first, changed before copying and restored on cancel, so those steps depend on each other's
' order. The piping lookup tries the active document, then DocDefinition, then DocFirmaTemplate,
' and stops at the first match.
Imports Autodesk.Revit.DB
Imports rev = Autodesk.Revit.Creation
Imports dbg = Autodesk.Revit.DB
Imports uig = Autodesk.Revit.UI

Partial Public Class LoadedFamilyDropHandler
    Implements uig.IDropHandler
    ''' <summary>
    ''' Groups every placed structural framing instance by its type ID, orders the groups by type
    ''' name and shows one line per type in a message box, for example "3 instances of type W10x12."
    ''' </summary>
    Function Execute_ListTypes(commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result
        ' Get the handles to the active document opened in Revit.
        Dim uidoc As Autodesk.Revit.UI.UIDocument = commandData.Application.ActiveUIDocument
        ' With no active UI document there is nothing to count, so the command reports Cancelled
        ' instead of failing.
        If uidoc Is Nothing Then
            Return Autodesk.Revit.UI.Result.Cancelled
        End If
        Dim doc As Autodesk.Revit.DB.Document = uidoc.Document

        ' Collect all structural framing elements in the model
        Dim collector As FilteredElementCollector = New FilteredElementCollector(doc)
        Dim filter As Autodesk.Revit.DB.ElementFilter = New ElementCategoryFilter(BuiltInCategory.OST_StructuralFraming)
        ' WhereElementIsNotElementType drops the type elements themselves, so only placed
        ' instances are counted.
        Dim pipeElements As IList(Of Element) = collector.WherePasses(filter).WhereElementIsNotElementType().ToElements()

        ' Group the elements according to their type
        Dim collectionPerPipeTypeId As IEnumerable(Of System.Linq.IGrouping(Of ElementId, Element)) = pipeElements.GroupBy(Function(Jx) Jx.GetTypeId())
        ' The sort key is the name of the type element behind each group's key, which gives an
        ' alphabetical list by type name.
        Dim sortedCollection As IEnumerable(Of System.Linq.IGrouping(Of ElementId, Element)) = collectionPerPipeTypeId.OrderBy(Function(J As System.Linq.IGrouping(Of ElementId, Element)) As String
                                                                                                                                    Return doc.GetElement(J.Key).Name
                                                                                                                                End Function)

        ' Count the elements within each type group
        Dim myStringBuilder As Text.StringBuilder = New Text.StringBuilder()
        For Each instancesOfSameType As System.Linq.IGrouping(Of ElementId, Element) In sortedCollection
            ' Groups whose key does not resolve to an ElementType are skipped and get no line in
            ' the output.
            Dim pType As ElementType = TryCast(doc.GetElement(instancesOfSameType.Key), ElementType)
            If pType Is Nothing Then
                Continue For
            End If

            Dim count As Integer = instancesOfSameType.Count()
            ' The plural suffix is dropped only for a count of exactly 1: 1 gives "1 instance", 2
            ' gives "2 instances".
            Dim postfix As String = "s"
            If count = 1 Then
                postfix = ""
            End If
            myStringBuilder.AppendLine(String.Format("{0} instance{1} of type {2}.", count, postfix, pType.Name))
        Next

        MsgBox(myStringBuilder.ToString())
        Return Autodesk.Revit.UI.Result.Succeeded

    End Function
    ''' <summary>
    ''' Lets the user pick one point-based family instance, saves its sill height, then repeatedly
    ''' shows the arrange dialog and copies the instance over a grid on each insert request,
    ''' restoring the original sill height when the loop is cancelled.
    ''' </summary>
    Sub subElektroAnreihenSelect(uidoc As Autodesk.Revit.UI.UIDocument)
        Dim doc As Autodesk.Revit.DB.Document = uidoc.Document
        Dim fI As Autodesk.Revit.DB.FamilyInstance = Nothing
        Dim myclsINI As New clsINI

        Dim uiSel As Autodesk.Revit.UI.Selection.Selection = uidoc.Selection
        Dim uiRef As Autodesk.Revit.DB.Reference = Nothing

        Try
            ' Pressing Esc raises OperationCanceledException and ends the command quietly. Any
            ' other failure, such as a picked element that cannot convert to FamilyInstance, goes
            ' to the general handler and shows its message.
            uiRef = uiSel.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element, "Select a FamilyInstanz")
            ' Get the element selected by the user
            If uiRef IsNot Nothing Then
                fI = doc.GetElement(uiRef.ElementId)
            End If
            If fI Is Nothing Then
                Exit Sub
            End If
        Catch ex As Autodesk.Revit.Exceptions.OperationCanceledException
            ' Esc at the pick ends the command.
            Exit Sub
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try

        ' get Location
        Dim lp As Autodesk.Revit.DB.LocationPoint = TryCast(fI.Location, Autodesk.Revit.DB.LocationPoint)
        ' Only instances placed by a single point can be arrayed; curve-based or unplaced
        ' instances end the command here.
        If lp Is Nothing Then
            Exit Sub
        End If
        ' p1 is the source position, and every copy is moved by the offset from this point to its
        ' grid position.
        Dim p1 As Autodesk.Revit.DB.XYZ = lp.Point
        Dim dxWall As Double = 0
        Dim dyWall As Double = 0

        ' Clearing these two pick points stops corner points from an earlier run being reused.
        pickPoint1 = Nothing
        pickPoint3 = Nothing

        ' The document, the instance and its original point are kept in class-level fields so they
        ' outlive this call.
        rap_UiDocument = uidoc
        objElAnreihenFamilyInst = fI
        oldElAnreihenPlace = p1

        ' Resetting the flags keeps a result left over from an earlier run from triggering an exit
        ' or an insert on the first pass.
        bolElAnreihenCancel = False
        bolElAnreihenEinfuegen = False
        bolElAnreihenPunktSelect = False

        dblELAnreihenAbstandX = 0
        dblELAnreihenAbstandY = 0

        Dim t As Autodesk.Revit.DB.Transaction

        Dim strELAnreihenVersatzBack As String = ""
        t = New Autodesk.Revit.DB.Transaction(doc, "Parameter Versatz")
        t.Start()

        Dim useID1 As New Autodesk.Revit.DB.BuiltInParameter
        useID1 = Autodesk.Revit.DB.BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM '-1001364

        Try
            Dim wallParam1 As Autodesk.Revit.DB.Parameter = fI.Parameter(useID1)
            If wallParam1 IsNot Nothing Then
                ' The current value is stored as text so it can later be written back with
                ' SetValueString. Doubles use AsValueString, the display-unit form that
                ' SetValueString accepts, and any other storage type leaves the text empty.
                Select Case wallParam1.StorageType
                    Case StorageType.Integer
                        strELAnreihenVersatzBack = wallParam1.AsInteger.ToString
                    Case StorageType.String
                        strELAnreihenVersatzBack = wallParam1.AsString
                    Case StorageType.Double
                        strELAnreihenVersatzBack = wallParam1.AsValueString
                End Select
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        t.Commit()

        If strELAnreihenVersatzBack <> "" Then
            ' The original offset is written to the INI file only when one was read.
            myclsINI.subIniWertSchreiben(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Offset", strELAnreihenVersatzBack)
        End If


AnfangElAnreihen:

        ' The loop repeats until bolElAnreihenCancel is True; each pass shows the dialog modally
        ' and acts on the flags it leaves behind.
        Do While bolElAnreihenCancel = False

            Try
                mywpfTinELAnreihen = New ArrangeElementsWindow()
                mywpfTinELAnreihen.ShowDialog()

            Catch ex As Exception
                MsgBox(ex.Message)
                bolElAnreihenCancel = True
                bolElAnreihenEinfuegen = False
            End Try


            ' A point-select request leaves the method at once, without restoring the sill height
            ' or clearing the stored fields.
            If bolElAnreihenPunktSelect = True Then
                bolElAnreihenPunktSelect = False
                bolElAnreihenCancel = False
                Exit Sub
            End If


            If bolElAnreihenEinfuegen = True Then
                bolElAnreihenEinfuegen = False
                bolElAnreihenCancel = False

                Dim tAbstandVersatz As Autodesk.Revit.DB.Transaction
                ' The new offset goes onto the source instance before copying, so every copy
                ' carries the same value.
                If strELAnreihenVersatz <> "" Then
                    tAbstandVersatz = New Autodesk.Revit.DB.Transaction(doc, "Parameter Versatz")
                    tAbstandVersatz.Start()

                    Dim useID As New Autodesk.Revit.DB.BuiltInParameter
                    useID = Autodesk.Revit.DB.BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM '-1001364

                    Try
                        Dim wallParam As Autodesk.Revit.DB.Parameter = fI.Parameter(useID)
                        If wallParam Is Nothing = False AndAlso wallParam.IsReadOnly = False Then
                            ' SetValueString parses the text in display units; read-only or
                            ' missing parameters are skipped.
                            wallParam.SetValueString(strELAnreihenVersatz)
                        End If
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                    tAbstandVersatz.Commit()
                End If

                LogList.Add("Family Insert Anreihen")
                Dim tAnreihen As Autodesk.Revit.DB.Transaction
                tAnreihen = New Autodesk.Revit.DB.Transaction(doc, "Insert Anreihen")
                tAnreihen.Start()

                Try
                    Dim myTodoLocation As Autodesk.Revit.DB.XYZ = Nothing
                    ' Start coordinates and distances come from fields, so each insert begins at
                    ' the same grid origin.
                    Dim myAbstandY As Double = dblELAnreihenYStart
                    Dim myAbstandX As Double = dblELAnreihenXStart
                    Dim myAbstandXoffset As Double = dblELAnreihenAbstandXStart
                    Dim myAbstandYoffset As Double = dblELAnreihenAbstandYStart
                    Dim myZählerY As Integer = 0
                    Dim bolOffsetX2 As Boolean = False
                    ' Rows run over y and columns over x, with counts converted from the
                    ' strELAnreihenZeileY and strELAnreihenSpalteX fields.
                    For y As Integer = 1 To strELAnreihenZeileY
                        For x As Integer = 1 To strELAnreihenSpalteX
                            ' When the previous row set bolOffsetX2, the first column is skipped,
                            ' so this row places one copy fewer: with 5 columns, x runs 2 to 5 and
                            ' makes 4 copies.
                            If bolOffsetX2 = True Then
                                x = x + 1
                                bolOffsetX2 = False
                            End If
                            ' Only X and Y are taken from the grid and the vector's Z is 0, so
                            ' copies keep the source elevation. For example, p1 (10,5,3) and
                            ' target (12,5) give the vector (2,0,0).
                            pickPoint = New Autodesk.Revit.DB.XYZ(myAbstandX, myAbstandY, 0)
                            dxWall = pickPoint.X - p1.X
                            dyWall = pickPoint.Y - p1.Y
                            Dim cVec As New Autodesk.Revit.DB.XYZ(dxWall, dyWall, 0)
                            Try
                                dbg.ElementTransformUtils.CopyElement(doc, fI.Id, cVec)
                            Catch ex As Exception
                                ' A failed copy only shows a message, and the loop carries on with
                                ' the next position.
                                MsgBox(ex.Message)
                            End Try
                            ' The along-row distance grows by dblELAnreihenAbstandX, and the next
                            ' position is computed from p14Temp, p23Temp and that distance by
                            ' funEndPunktausPunktPunktDistance.
                            myAbstandXoffset = myAbstandXoffset + dblELAnreihenAbstandX
                            myTodoLocation = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, myAbstandXoffset)
                            myAbstandX = myTodoLocation.X
                            myAbstandY = myTodoLocation.Y
                        Next
                        myZählerY = myZählerY + 1
                        If bolElAnreihenSprinkler = True Then
                            ' In sprinkler mode, myZählerY/2 has a fractional part only after odd
                            ' rows. The comma replacement lets the "." test work whatever the
                            ' decimal separator: after row 1, 0.5 sets the skip for row 2, and
                            ' after row 2, 1 does not.
                            If Replace(myZählerY / 2, ",", ".").Contains(".") Then
                                myAbstandXoffset = dblELAnreihenAbstandXStart
                                bolOffsetX2 = True
                            Else
                                ' Both branches return the column distance to its start, so each
                                ' row restarts at the same along-row offset.
                                myAbstandXoffset = dblELAnreihenAbstandXStart
                            End If
                        Else
                            myAbstandXoffset = dblELAnreihenAbstandXStart
                        End If
                        ' Each row steps dblELAnreihenAbstandY further along the 1-4 and 2-3
                        ' edges, and the resulting points p14Temp and p23Temp replace the shared
                        ' fields before the next row's first position is computed.
                        myAbstandYoffset = myAbstandYoffset + dblELAnreihenAbstandY
                        p14Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint1, pickPoint4, myAbstandYoffset)
                        p23Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint2, pickPoint3, myAbstandYoffset)
                        myTodoLocation = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, myAbstandXoffset)
                        myAbstandX = myTodoLocation.X
                        myAbstandY = myTodoLocation.Y
                    Next

                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
                ' Commit runs even after a caught error, so copies made before the failure stay in
                ' the model.
                tAnreihen.Commit()
            End If

        Loop
        ' Only a cancelled loop reaches the restore; the point-select path has already returned.
        If bolElAnreihenCancel = True Then
            bolElAnreihenCancel = False
            ' The saved value is written back only when it differs from the last requested offset;
            ' for example, an original "900" changed to "1200" is set back to "900".
            If strELAnreihenVersatzBack <> strELAnreihenVersatz Then
                Try
                    Dim tAbstandVersatzBack As Autodesk.Revit.DB.Transaction
                    tAbstandVersatzBack = New Autodesk.Revit.DB.Transaction(doc, "Parameter Versatz Back")
                    tAbstandVersatzBack.Start()

                    Dim useID As New Autodesk.Revit.DB.BuiltInParameter
                    useID = Autodesk.Revit.DB.BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM '-1001364

                    Try
                        Dim wallParam As Autodesk.Revit.DB.Parameter = fI.Parameter(useID)
                        If wallParam Is Nothing = False AndAlso wallParam.IsReadOnly = False Then
                            wallParam.SetValueString(strELAnreihenVersatzBack)
                        End If
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                    tAbstandVersatzBack.Commit()


                Catch ex As Exception

                End Try
            End If

        Else

        End If
    End Sub
    ''' <summary>
    ''' Picks a piping system type name from the list chosen by strArt, asking the user when the
    ''' list has more than one entry. It then uses that type from the active document, or copies it
    ''' from DocDefinition or DocFirmaTemplate, and reports the outcome in a message box.
    ''' </summary>
    Public Sub subSystemePlumbing(strArt As String, uidoc As Autodesk.Revit.UI.UIDocument)
        Try
            Dim autodeskSystem As Autodesk.Revit.DB.Plumbing.PipingSystemType = Nothing
            Dim systemTypes = New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document)
            systemTypes.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipingSystemType))
            Dim bolInsert As Boolean = False
            Dim bolInsert2 As Boolean = False
            ' Clearing arrayTyp means any strArt other than the three keys leads to the
            ' strDialog11 message.
            arrayTyp = Nothing
            Select Case strArt
                Case "S-ALLE"
                    arrayTyp = arrayTypSystemListAlle
                Case "S-Hz"
                    arrayTyp = arrayTypSystemListHz
                Case "S-Sa"
                    arrayTyp = arrayTypSystemListSa
            End Select
            If arrayTyp Is Nothing = False Then
                If arrayTyp.Length > 1 Then
                    Array.Sort(arrayTyp)
                    ' strFamiliyTyp is cleared before the dialog so that an empty value afterwards
                    ' means nothing was chosen.
                    strFamiliyTyp = ""
                    mywpfTinTyp = New TypeSelectionWindow()
                    ' The cursor position is in screen pixels and is divided by the display scale
                    ' for WPF placement: cursor X 1500 at scale 1.5 gives Left 1000.
                    mywpfTinTyp.Left = System.Windows.Forms.Cursor.Position.X / dblDisplayScallX
                    mywpfTinTyp.Top = System.Windows.Forms.Cursor.Position.Y / dblDisplayScallY
                    mywpfTinTyp.ShowDialog()
                    If strFamiliyTyp = "" Then
                        Exit Sub
                    End If
                Else
                    ' A single-entry list is used directly, with no dialog.
                    strFamiliyTyp = arrayTyp(0)
                End If
                ' The first type whose name matches exactly is taken.
                For Each SystemType As Autodesk.Revit.DB.Plumbing.PipingSystemType In systemTypes
                    If SystemType.Name = strFamiliyTyp Then
                        autodeskSystem = SystemType
                        Exit For
                    End If
                Next
                If autodeskSystem Is Nothing Then
                    If DocDefinition Is Nothing = False Then
                        systemTypes = New Autodesk.Revit.DB.FilteredElementCollector(DocDefinition)
                        systemTypes.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipingSystemType))
                        Dim y As Integer = 0
                        For Each SystemType As Autodesk.Revit.DB.Plumbing.PipingSystemType In systemTypes
                            If SystemType.Name = strFamiliyTyp Then
                                ' y counts the position in the collector, so ElementAt(y) returns
                                ' the same type as SystemType.
                                Dim zFam As Autodesk.Revit.DB.Element = systemTypes.ElementAt(y)
                                Dim colCopyElements = New Autodesk.Revit.DB.FilteredElementCollector(DocDefinition)
                                Dim copyIDs As ICollection(Of ElementId) = colCopyElements.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipingSystemType)).ToElementIds
                                ' The ID collection is emptied and refilled so that only the
                                ' matching type is copied.
                                copyIDs.Clear()
                                copyIDs.Add(systemTypes.ElementAt(y).Id)
                                Dim tPasteType As Autodesk.Revit.DB.Transaction = New Autodesk.Revit.DB.Transaction(uidoc.Document, "Insert CopySystem")
                                tPasteType.Start()
                                Try
                                    Dim oCopyPasteOptions As Autodesk.Revit.DB.CopyPasteOptions = New Autodesk.Revit.DB.CopyPasteOptions()
                                    ' CustomCopyHandler is given the task of deciding what happens
                                    ' when a copied type name already exists in the target.
                                    oCopyPasteOptions.SetDuplicateTypeNamesHandler(New CustomCopyHandler())
                                    Autodesk.Revit.DB.ElementTransformUtils.CopyElements(DocDefinition, copyIDs, rap_Document, Autodesk.Revit.DB.Transform.Identity, oCopyPasteOptions)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                    ' A failed paste is rolled back and the whole routine ends
                                    ' without trying the template.
                                    tPasteType.RollBack()
                                    Exit Sub
                                End Try
                                tPasteType.Commit()
                                bolInsert = True
                                ' autodeskSystem holds the source document's element and serves
                                ' only as the found marker for the checks below.
                                autodeskSystem = SystemType
                                Exit For
                            End If
                            y = y + 1
                        Next
                    End If
                End If
                ' The template document is searched only when neither the active document nor
                ' DocDefinition supplied the type.
                If autodeskSystem Is Nothing Then
                    If DocFirmaTemplate Is Nothing = False Then
                        systemTypes = New Autodesk.Revit.DB.FilteredElementCollector(DocFirmaTemplate)
                        systemTypes.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipingSystemType))
                        Dim y As Integer = 0
                        For Each SystemType As Autodesk.Revit.DB.Plumbing.PipingSystemType In systemTypes
                            If SystemType.Name = strFamiliyTyp Then
                                Dim colCopyElements = New Autodesk.Revit.DB.FilteredElementCollector(DocFirmaTemplate)
                                Dim copyIDs As ICollection(Of ElementId) = colCopyElements.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipingSystemType)).ToElementIds
                                copyIDs.Clear()
                                copyIDs.Add(systemTypes.ElementAt(y).Id)
                                Dim tPasteType As Autodesk.Revit.DB.Transaction = New Autodesk.Revit.DB.Transaction(uidoc.Document, "Insert CopySystem")
                                tPasteType.Start()
                                Try
                                    Dim oCopyPasteOptions As Autodesk.Revit.DB.CopyPasteOptions = New Autodesk.Revit.DB.CopyPasteOptions()
                                    oCopyPasteOptions.SetDuplicateTypeNamesHandler(New CustomCopyHandler())
                                    Autodesk.Revit.DB.ElementTransformUtils.CopyElements(DocFirmaTemplate, copyIDs, rap_Document, Autodesk.Revit.DB.Transform.Identity, oCopyPasteOptions)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                    tPasteType.RollBack()
                                    Exit Sub
                                End Try
                                tPasteType.Commit()
                                bolInsert2 = True
                                autodeskSystem = SystemType
                                Exit For
                            End If
                            y = y + 1
                        Next
                    End If

                End If
                If autodeskSystem Is Nothing = False Then
                    ' strDialog10 is shown when the type was found in the active document or
                    ' copied into it; when no source had the name, no message appears.
                    MsgBox(strDialog10)
                End If
            Else
                MsgBox(strDialog11)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
