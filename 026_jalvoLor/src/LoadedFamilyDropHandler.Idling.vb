' Handles Revit's Idling event after elements have been dropped, processing the element ids
' collected in _added_element_ids according to two flags. With bolWireInserting set, it shows a
' dialog listing the connector origins of each added wire. With bolFamilyInserting set, it opens
' one transaction, then moves, centres or copies each dropped family instance in a grid, as
' strFamilyArt selects through the strToolTip values. It then writes parameters read from an XML
' file that sits beside the family file. Placement uses shared fields that the modal dialogs
' opened here read or set, so each dialog must be shown before the fields it fills are used.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.XPath
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Partial Public Class LoadedFamilyDropHandler
    Implements IDropHandler

    Private Sub OnIdling(ByVal sender As Object, ByVal e As Autodesk.Revit.UI.Events.IdlingEventArgs)
        ' A fresh instance is made on every idle call; the grid placement below uses it to compute
        ' each next start point.
        myclsTinCommands = New clsTinCommands
        ' The flag is cleared before any work, so one drop is reported only once even if reading
        ' the wires fails. This branch leaves _added_element_ids untouched for the family branch
        ' below.
        If bolWireInserting = True Then
            bolWireInserting = False
            If _added_element_ids.Count > 0 Then
                ' Any Revit or cast failure while reading a wire ends the whole report silently.
                Try
                    Dim uiApp As UIApplication = CType(sender, UIApplication)
                    Dim uiDoc As UIDocument = uiApp.ActiveUIDocument
                    Dim doc As Document = uiDoc.Document
                    For Each element_id As ElementId In _added_element_ids
                        If TypeOf (doc.GetElement(element_id)) Is Autodesk.Revit.DB.Electrical.Wire Then
                            Dim w As Autodesk.Revit.DB.Electrical.Wire = doc.GetElement(element_id)
                            If w.ConnectorManager.Connectors.IsEmpty = False Then
                                ' For each wire, the text starts with the owner name, then gets
                                ' one X and one Y line per End, Curve or Physical connector; other
                                ' connector types and non-Connector items add nothing.
                                Dim connectorInhalt As String = "Connector is owned by: " & Convert.ToString(w.ConnectorManager.Owner.Name)
                                Dim connection As ConnectorSet = w.ConnectorManager.Connectors
                                Dim connectorIterator As ConnectorSetIterator = connection.ForwardIterator()
                                While connectorIterator.MoveNext
                                    Dim cc As Autodesk.Revit.DB.Connector
                                    cc = TryCast(connectorIterator.Current, Autodesk.Revit.DB.Connector)
                                    If (cc IsNot Nothing) Then
                                        If cc.ConnectorType = ConnectorType.End OrElse cc.ConnectorType = ConnectorType.Curve OrElse cc.ConnectorType = ConnectorType.Physical Then
                                            connectorInhalt = connectorInhalt & vbLf & "Origin.X: " & cc.Origin.X


                                            connectorInhalt = connectorInhalt & vbLf & "Origin.Y: " & cc.Origin.Y
                                        End If
                                    End If
                                End While

                                ' One dialog is shown per wire that has connectors, so three such
                                ' wires give three dialogs.
                                TaskDialog.Show("Revit", connectorInhalt)
                            End If
                        End If
                    Next
                Catch
                End Try

            End If
        End If

        'NeuePlatzierung
        If bolFamilyInserting = True Then
            If _added_element_ids.Count > 0 Then
                ' The ids are copied to integers first, because the cancel path of the grid case
                ' calls RemoveAt on _added_element_ids while this loop runs; iterating the copy
                ' keeps that removal from breaking the enumeration.
                Dim lstTinElement_ids As New List(Of Integer)
                For Each element_id As ElementId In _added_element_ids
                    lstTinElement_ids.Add(element_id.IntegerValue)
                Next

                Dim TransactionW As Transaction = Nothing
                Try
                    Dim uiApp As UIApplication = CType(sender, UIApplication)
                    Dim uiDoc As UIDocument = uiApp.ActiveUIDocument
                    Dim doc As Document = uiDoc.Document
                    Dim tinElementId As ElementId
                    Dim famElement As FamilyInstance
                    Dim locPoint As LocationPoint
                    Dim XYZ_place As XYZ
                    Dim dblOldMoveX As Double
                    Dim dblOldMoveY As Double


                    ' One transaction wraps all elements of this drop, named after strFamilyArt,
                    ' or "Add Projektparameter" when that is empty; the grid case may commit and
                    ' restart it several times.
                    TransactionW = New Transaction(uiDoc.Document)
                    If strFamilyArt = "" Then
                        TransactionW.Start("Add Projektparameter")
                    Else
                        TransactionW.Start(strFamilyArt)

                    End If
                    For Each iElementTinID As Integer In lstTinElement_ids

                        tinElementId = New ElementId(iElementTinID)
                        Try
                            ' The element is assigned to a FamilyInstance variable, so an element
                            ' of another kind fails the conversion and is skipped by the Catch, as
                            ' is a missing element.
                            famElement = doc.GetElement(tinElementId)
                        Catch ex As Exception
                            Continue For
                        End Try

                        If famElement Is Nothing Then
                            Continue For
                        End If
                        locPoint = TryCast(famElement.Location, LocationPoint)
                        If locPoint IsNot Nothing Then
                            XYZ_place = locPoint.Point
                        End If
                        ' The move offsets are reset for each element, so a value left over from
                        ' the previous element never moves the next one.
                        dblOldMoveX = 0
                        dblOldMoveY = 0

                        ' An element without a point location (line-based) stays where it was
                        ' drawn; only its parameters are set.
                        Dim strPaletteName As String = If(locPoint Is Nothing, "", strFamilyArt)
                        Select Case strPaletteName

                            ' Relative placement: the user picks a reference point, and the dialog
                            ' gives an offset from it. Cancelling the pick or a dialog failure
                            ' leaves the element where it was dropped but still sets its
                            ' parameters below.
                            Case strToolTip5


                                Try
                                    pickPoint1 = uiDoc.Selection.PickPoint("Click relative Point")
                                Catch ex As Exception
                                    Exit Select
                                End Try

                                Try
                                    ' The shared offset text is emptied before the dialog, so the
                                    ' parameter is written only when the dialog supplies a new
                                    ' value.
                                    strELAnreihenVersatz = ""
                                    subRelativShow()
                                Catch ex As Exception
                                    Exit Select
                                End Try


                                If strELAnreihenVersatz <> "" Then
                                    Dim parameterName As BuiltInParameter = CType(-1001364, BuiltInParameter)
                                    Try
                                        Dim par As Parameter = famElement.Parameter(parameterName)
                                        If par IsNot Nothing AndAlso par.IsReadOnly = False Then
                                            ' Commas become dots so the text parses under the
                                            ' invariant culture whether a comma or a dot was
                                            ' typed, e.g. "12,5" gives 12.5.
                                            strELAnreihenVersatz = Replace(strELAnreihenVersatz, ",", ".")
                                            par.SetValueString(Double.Parse(strELAnreihenVersatz, System.Globalization.CultureInfo.InvariantCulture))
                                        End If
                                    Catch ex As Exception
                                        MsgBox(ex.Message)
                                    End Try
                                End If

                                strELAnreihenVersatz = Replace(strELAnreihenVersatz, ",", ".")

                                ' The dialog offsets are divided by 304.8 before they are added,
                                ' so an X offset of 304.8 moves the target by 1. The Z of 300 has
                                ' no effect, because only the X and Y differences are used below.
                                pickPoint = New XYZ(pickPoint1.X + dblELRelativX / 304.8, pickPoint1.Y + dblELRelativY / 304.8, 300)

                                ' The move vector runs from the dropped location to the target.
                                ' For example, a pick at (10, 5) with offsets 304.8 and 0 gives
                                ' the target (11, 5); an element at (2, 3) then moves by (9, 2,
                                ' 0).
                                dblOldMoveX = pickPoint.X - XYZ_place.X
                                dblOldMoveY = pickPoint.Y - XYZ_place.Y

                                Dim XYZ_moveSet1 As New XYZ(dblOldMoveX, dblOldMoveY, 0)
                                LogList.Add("Family Insert Relativ")
                                Try

                                    ElementTransformUtils.MoveElement(doc, famElement.Id, XYZ_moveSet1)

                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try

                            ' Centred placement: two picks are made, and the element moves to the
                            ' midpoint between them. Cancelling either pick leaves it in place.
                            Case strToolTip6

                                Try
                                    pickPoint1 = uiDoc.Selection.PickPoint("Click first Point")
                                    pickPoint2 = uiDoc.Selection.PickPoint("Click second Point")
                                Catch ex As Exception
                                    Exit Select
                                End Try
                                pickPoint = pickPoint1

                                ' All four branches give the same midpoint: half the difference
                                ' plus the smaller coordinate. For example, (0, 4) and (6, 0) take
                                ' the else branch on Y and give (3, 2); equal X values fall to the
                                ' outer Else and give that X.
                                If pickPoint1.X < pickPoint2.X Then
                                    If pickPoint1.Y < pickPoint2.Y Then
                                        pickPoint = New XYZ(((pickPoint2.X - pickPoint1.X) / 2) + pickPoint1.X, ((pickPoint2.Y - pickPoint1.Y) / 2) + pickPoint1.Y, 0)
                                    Else
                                        pickPoint = New XYZ(((pickPoint2.X - pickPoint1.X) / 2) + pickPoint1.X, ((pickPoint1.Y - pickPoint2.Y) / 2) + pickPoint2.Y, 0)
                                    End If

                                Else
                                    If pickPoint1.Y < pickPoint2.Y Then
                                        pickPoint = New XYZ(((pickPoint1.X - pickPoint2.X) / 2) + pickPoint2.X, ((pickPoint2.Y - pickPoint1.Y) / 2) + pickPoint1.Y, 0)
                                    Else
                                        pickPoint = New XYZ(((pickPoint1.X - pickPoint2.X) / 2) + pickPoint2.X, ((pickPoint1.Y - pickPoint2.Y) / 2) + pickPoint2.Y, 0)
                                    End If
                                End If

                                dblOldMoveX = pickPoint.X - XYZ_place.X
                                dblOldMoveY = pickPoint.Y - XYZ_place.Y

                                Dim XYZ_moveSet2 As New XYZ(dblOldMoveX, dblOldMoveY, 0)
                                LogList.Add("Family Insert Zentriert")
                                Try

                                    ElementTransformUtils.MoveElement(doc, famElement.Id, XYZ_moveSet2)

                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try

                            ' Grid placement: the dropped instance acts as a template that is
                            ' copied in a grid, once or several times, until the dialog is
                            ' cancelled.
                            Case strToolTip12
                                'Elementair anreihen
                                pickPoint1 = Nothing
                                pickPoint3 = Nothing
                                ' The document, template and its location go into shared fields,
                                ' and the flags and spacings are reset, before the dialog is first
                                ' shown.
                                rap_UiDocument = uiDoc
                                objElAnreihenFamilyInst = famElement
                                oldElAnreihenPlace = XYZ_place
                                bolElAnreihenCancel = False
                                bolElAnreihenEinfuegen = False
                                bolElAnreihenPunktSelect = False
                                dblELAnreihenAbstandX = 0
                                dblELAnreihenAbstandY = 0
                                ' The copies take the template's values, so the XML parameters
                                ' held go on it before the first grid.
                                If lstParametersNotFound IsNot Nothing Then clsTinCommands_.funSetParameters(uiDoc.Document, famElement, lstParametersNotFound)

                                ' The dialog is shown again after each pass. A point-select result
                                ' simply reopens it, an insert result places one grid, and the
                                ' loop ends only when bolElAnreihenCancel becomes True. An
                                ' exception from the dialog also sets it.
                                While bolElAnreihenCancel = False


                                    Try
                                        subAnreihenShow()
                                    Catch ex As Exception
                                        MsgBox(ex.Message)
                                        bolElAnreihenCancel = True
                                        bolElAnreihenEinfuegen = False
                                    End Try
                                    If bolElAnreihenPunktSelect = True Then
                                        bolElAnreihenPunktSelect = False
                                        bolElAnreihenCancel = False
                                        Continue While
                                    End If
                                    If bolElAnreihenEinfuegen Then
                                        bolElAnreihenEinfuegen = False
                                        bolElAnreihenCancel = False

                                        If strELAnreihenVersatz <> "" Then
                                            Dim parameterName As BuiltInParameter = CType(-1001364, BuiltInParameter)
                                            Try
                                                Dim par As Parameter = famElement.Parameter(parameterName)
                                                If par IsNot Nothing AndAlso par.IsReadOnly = False Then
                                                    ' This path converts the offset text with CDbl,
                                                    ' which follows the current culture, unlike the
                                                    ' relative case above.
                                                    par.SetValueString(CDbl(strELAnreihenVersatz))
                                                End If
                                            Catch ex As Exception
                                                MsgBox(ex.Message)
                                            End Try
                                        End If
                                        LogList.Add("Family Insert Anreihen")
                                        Try


                                            Dim dblStartY As Double = dblELAnreihenYStart
                                            Dim newXYZ As XYZ = Nothing
                                            Dim dblStartX As Double = dblELAnreihenXStart
                                            Dim dblStartAbstandX As Double = dblELAnreihenAbstandXStart
                                            Dim dblStartAbstandY As Double = dblELAnreihenAbstandYStart
                                            Dim intcheckSprinkler As Integer = 0
                                            Dim bolPassendStart As Boolean = False

                                            ' Rows run from 1 to CInt(strELAnreihenZeileY) and
                                            ' columns from 1 to CInt(strELAnreihenSpalteX); a text
                                            ' that is not a number throws, and the Catch below
                                            ' reports it without committing.
                                            For Z As Integer = 1 To CInt(strELAnreihenZeileY)
                                                For S As Integer = 1 To CInt(strELAnreihenSpalteX)
                                                    If bolPassendStart Then
                                                        ' In a staggered row, raising the loop counter skips
                                                        ' the first column, so that row gets one copy fewer:
                                                        ' five columns give four copies.
                                                        S += 1
                                                        bolPassendStart = False
                                                    End If

                                                    pickPoint = New XYZ(dblStartX, dblStartY, 0)


                                                    dblOldMoveX = pickPoint.X - XYZ_place.X
                                                    dblOldMoveY = pickPoint.Y - XYZ_place.Y

                                                    Dim XYZ_moveSet3 As New XYZ(dblOldMoveX, dblOldMoveY, 0)
                                                    Try

                                                        ' Each copy is offset from the template by the
                                                        ' vector from its location to the current start
                                                        ' point, so the template itself stays where it was.
                                                        ElementTransformUtils.CopyElement(doc, famElement.Id, XYZ_moveSet3)

                                                    Catch ex As Exception
                                                        MsgBox(ex.Message)
                                                    End Try
                                                    ' After each copy, the distance along the row grows
                                                    ' by the X spacing, and the next start point comes
                                                    ' from p14Temp, p23Temp and that distance.
                                                    dblStartAbstandX = dblStartAbstandX + dblELAnreihenAbstandX
                                                    newXYZ = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, dblStartAbstandX)
                                                    dblStartX = newXYZ.X
                                                    dblStartY = newXYZ.Y
                                                Next
                                                intcheckSprinkler += 1
                                                If bolElAnreihenSprinkler Then
                                                    ' intcheckSprinkler / 2 has a fractional part only
                                                    ' for odd counts, and commas are replaced so the
                                                    ' test sees a dot under any culture. After row 1,
                                                    ' the count is 1 and "0.5" contains a dot, so row 2
                                                    ' is staggered; after row 2, "1" does not, so row 3
                                                    ' is not.
                                                    If CStr(Replace(intcheckSprinkler / 2, ",", ".")).Contains(".") Then
                                                        ' With the sprinkler option, a staggered row starts
                                                        ' at twice the first X distance.
                                                        dblStartAbstandX = dblELAnreihenAbstandXStart * 2
                                                        bolPassendStart = True
                                                    Else
                                                        dblStartAbstandX = dblELAnreihenAbstandXStart
                                                    End If
                                                ElseIf bolElAnreihenSprinklerSymbolAbstand Then
                                                    If CStr(Replace(intcheckSprinkler / 2, ",", ".")).Contains(".") Then
                                                        ' With the symbol-spacing option, a staggered row
                                                        ' starts half a spacing further. For example, a
                                                        ' start of 1 with a spacing of 2 gives 2.
                                                        dblStartAbstandX = dblELAnreihenAbstandXStart + dblELAnreihenAbstandX / 2
                                                        bolPassendStart = True
                                                    Else
                                                        dblStartAbstandX = dblELAnreihenAbstandXStart
                                                    End If
                                                Else
                                                    dblStartAbstandX = dblELAnreihenAbstandXStart
                                                End If
                                                dblStartAbstandY = dblStartAbstandY + dblELAnreihenAbstandY

                                                ' After each row, the Y distance grows, the two row
                                                ' end points are taken from pickPoint1 toward
                                                ' pickPoint4 and from pickPoint2 toward pickPoint3,
                                                ' and the next row's first point is found along
                                                ' them.
                                                p14Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint1, pickPoint4, dblStartAbstandY)
                                                p23Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint2, pickPoint3, dblStartAbstandY)

                                                newXYZ = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, dblStartAbstandX)
                                                dblStartX = newXYZ.X
                                                dblStartY = newXYZ.Y
                                            Next

                                            ' Each finished grid is committed at once, and a new
                                            ' transaction is opened, so a failure in a later step
                                            ' can roll back only the work after this grid.
                                            TransactionW.Commit()
                                            TransactionW = New Transaction(uiDoc.Document)
                                            TransactionW.Start("Anreihen")
                                        Catch ex As Exception
                                            MsgBox(ex.Message)
                                        End Try


                                    End If
                                End While

                                ' The loop only ends on cancel. Pending work is committed
                                ' first, then a separate transaction deletes the dropped
                                ' template, so only the placed copies stay. The deleted
                                ' template takes no parameters below.
                                If bolElAnreihenCancel Then
                                    ' The flag is cleared so the next drop starts with the grid
                                    ' dialog open.
                                    bolElAnreihenCancel = False
                                    Try
                                        TransactionW.Commit()
                                        TransactionW = New Transaction(uiDoc.Document)
                                        TransactionW.Start("Delete dropped family")
                                        ' The first id is removed from the shared list, while this
                                        ' loop keeps working on its own integer copy. Continue For
                                        ' skips the parameter step for the deleted template.
                                        _added_element_ids.RemoveAt(0)
                                        doc.Delete(famElement.Id)
                                        Continue For
                                    Catch ex As Exception
                                        MsgBox(ex.Message)
                                    End Try
                                Else
                                End If


                            Case Else
                        End Select
                        Try
                            ' Parameters are read from XML only when no list is held yet; once
                            ' built, the list stays in lstParametersNotFound, and the Else branch
                            ' reuses it for the next elements without reading the file again.
                            If lstParametersNotFound Is Nothing OrElse lstParametersNotFound.Count = 0 Then
                                Dim xmlDoc As New XmlDocument
                                Dim xmlTinRecreate As XmlNode
                                Dim xmlTypen As XmlNodeList
                                Dim xmlParameter As XmlNodeList
                                Dim xmlTypeParametersList As XmlNodeList = Nothing
                                Try
                                    Dim strIdentiryName = "Name"
                                    Dim strIdentiryValue = "Value"
                                    ' strSprache selects which value element is read: Value,
                                    ' Value1, Value2 or Value3. Parameter names are always read
                                    ' from the Name element.
                                    If strSprache = "francaise" Then
                                        strIdentiryName = "Name1"
                                        strIdentiryValue = "Value1"
                                    End If
                                    If strSprache = "italiano" Then
                                        strIdentiryName = "Name2"
                                        strIdentiryValue = "Value2"
                                    End If
                                    If strSprache = "english" Then
                                        strIdentiryName = "Name3"
                                        strIdentiryValue = "Value3"
                                    End If

                                    ' The XML file sits in the family file's directory and shares
                                    ' its base name: the directory, strTrennzeichen, the base name
                                    ' and ".xml". Without that file, no parameters are set.
                                    Dim strPathXmlFileName As String = Path.GetDirectoryName(strRFAName) & strTrennzeichen & Path.GetFileNameWithoutExtension(strRFAName) & ".xml"
                                    If File.Exists(strPathXmlFileName) Then
                                        xmlDoc.Load(strPathXmlFileName)
                                        xmlTinRecreate = xmlDoc.DocumentElement
                                        xmlTypen = xmlTinRecreate.SelectNodes("Typ")
                                        xmlParameter = xmlTinRecreate.SelectNodes("Parameter")
                                        Try

                                            For intcounter As Integer = 0 To xmlTypen.Count - 1
                                                ' The first Typ whose ID text equals the instance's
                                                ' type name supplies the type-specific parameters;
                                                ' the Exit For ignores later matches.
                                                If famElement.Symbol.Name = xmlTypen.Item(intcounter).Item("ID").InnerText Then
                                                    xmlTypeParametersList = xmlTypen.Item(intcounter).SelectNodes("Parameter")
                                                    Exit For
                                                End If
                                            Next
                                            lstParametersNotFound = New List(Of clsTinCommands_.SetParameters)
                                            For U As Integer = 0 To xmlParameter.Count - 1
                                                ' Common parameters come first, then the type ones.
                                                ' A malformed GUID or a missing element here aborts
                                                ' the whole XML step silently, with no parameters
                                                ' set.
                                                lstParametersNotFound.Add(New clsTinCommands_.SetParameters With {.GUID = New Guid(xmlParameter.Item(U).Item("Guid").InnerText), .Name = xmlParameter.Item(U).Item("Name").InnerText, .Value = xmlParameter.Item(U).Item(strIdentiryValue).InnerText})
                                            Next

                                            ' If no type matched, the list is Nothing and only
                                            ' the common parameters are set.
                                            If xmlTypeParametersList IsNot Nothing Then
                                            For U As Integer = 0 To xmlTypeParametersList.Count - 1
                                                Try
                                                    ' An unreadable type entry is skipped on its own, so
                                                    ' the remaining entries are still added.
                                                    lstParametersNotFound.Add(New clsTinCommands_.SetParameters With {.GUID = New Guid(xmlTypeParametersList.Item(U).Item("Guid").InnerText), .Name = xmlTypeParametersList.Item(U).Item("Name").InnerText, .Value = xmlTypeParametersList.Item(U).Item(strIdentiryValue).InnerText})
                                                Catch ex As Exception

                                                End Try
                                            Next
                                            End If


                                            clsTinCommands_.funSetParameters(uiDoc.Document, famElement, lstParametersNotFound)

                                        Catch ex As Exception
                                        End Try

                                    End If

                                Catch ex As Exception
                                    MsgBox(ex.StackTrace)
                                End Try

                            Else
                                Call clsTinCommands_.funSetParameters(uiDoc.Document, famElement, lstParametersNotFound)
                            End If
                        Catch ex As Exception

                        End Try


                    Next
                    ' The last open transaction, initial or restarted by the grid case, is
                    ' committed once all elements are done, and the handled ids are cleared.
                    TransactionW.Commit()
                    _added_element_ids.Clear()
                Catch ex As Exception
                    ' On failure, only a transaction that is still open is rolled back; grids
                    ' already committed stay. The ids are cleared either way, so the same drop is
                    ' not processed again.
                    If TransactionW IsNot Nothing Then
                        If TransactionW.HasStarted() AndAlso Not TransactionW.HasEnded() Then
                            TransactionW.RollBack()
                        End If
                        TransactionW.Dispose()
                    End If
                    _added_element_ids.Clear()
                    MsgBox(ex.Message)
                End Try
            End If
            ' The flag is reset even when no ids were collected, so a drop with nothing added is
            ' not retried on the next idle call.
            bolFamilyInserting = False
        End If

    End Sub

    ''' <summary>
    ''' Shows the relative placement dialog at the cursor; it sets the X/Y offsets.
    ''' </summary>
    Private Sub subRelativShow()
        mywpfTinELRelativ = New wpfTinELRelativ
        ' The cursor position is divided by the display scale, so the dialog opens at the cursor.
        ' For example, 1500 with a scale of 1.5 places it at 1000.
        mywpfTinELRelativ.Left = Cursor.Position.X / dblDisplayScallX
        mywpfTinELRelativ.Top = Cursor.Position.Y / dblDisplayScallY
        mywpfTinELRelativ.ShowDialog()
    End Sub

    ''' <summary>
    ''' A new modal window is made on every call, so each loop pass starts from a fresh dialog, and
    ''' the shared flags read after it reflect only that closed window.
    ''' </summary>
    Private Sub subAnreihenShow()
        mywpfTinELAnreihen = New ArrangeElementsWindow
        mywpfTinELAnreihen.ShowDialog()
    End Sub

End Class
