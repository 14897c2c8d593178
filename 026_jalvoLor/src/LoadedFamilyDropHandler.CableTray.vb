' Offers the user the cable tray types they can draw and starts Revit's placement of the chosen
' one. Type names are gathered into the shared array arrayTyp: first from the active project,
' then, when the INI setting allows it, from DocDefinition and DocFirmaTemplate without
' duplicates. A pick dialog fills strFamiliyTyp when there is more than one name. A type missing
' from the project is copied in from DocDefinition or else DocFirmaTemplate, looked up again by
' name, and handed to PostRequestForElementTypePlacement.
Imports System.Drawing
Imports System.Windows.Forms
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.DB.Events
Imports Autodesk.Revit.DB.Structure


Partial Public Class LoadedFamilyDropHandler
    Implements IDropHandler

#Region "Elemente zeichnen"
    ''' <summary>
    ''' strArt is not read here; uidoc supplies the project document that is searched and placed
    ''' into.
    ''' </summary>
    Public Sub subElektroTrasseZeichnen(ByVal strArt As String, uidoc As UIDocument)
        Try


            ' Stays Nothing until a project type whose name equals strFamiliyTyp is found; every
            ' later branch checks it.
            Dim objMEIDELEITER As CableTrayType = Nothing
            Dim objMEIDELEITERS As New FilteredElementCollector(uidoc.Document)
            Dim blnExists As Boolean = False

            ' Counts the names added so far, so each ReDim Preserve grows arrayTyp by one slot and
            ' the array length stays equal to intcount.
            Dim intcount As Integer = 0
            Dim inifileTIN As New clsINI
            objMEIDELEITERS.OfClass(GetType(CableTrayType))
            For Each CableTrayType As CableTrayType In objMEIDELEITERS

                ' arrayTyp is shared state, so this resize also drops entries left over from an
                ' earlier call.
                ReDim Preserve arrayTyp(intcount)
                arrayTyp(intcount) = CableTrayType.Name
                intcount += 1
                blnExists = True 'Mindestens ein Element muss vorhanden sein für blnExists = true

            Next

            ' Template types are merged only when the INI lookup returns exactly "1"; otherwise
            ' only project types are offered.
            If inifileTIN.Browser_Projekt_FromTemplate(strBrowserLokalINIPath) = "1" Then


                If DocDefinition IsNot Nothing Then
                    'Strang
                    Dim objMEIDELEITERSDOC As New FilteredElementCollector(DocDefinition)
                    objMEIDELEITERSDOC.OfClass(GetType(CableTrayType))
                    Dim blnExists1 As Boolean = False
                    ' With an empty list no duplicate check is needed, and blnExists is set here
                    ' because the project loop did not set it.
                    If intcount = 0 Then
                        For Each CableTrayType As CableTrayType In objMEIDELEITERSDOC
                            ReDim Preserve arrayTyp(intcount)
                            arrayTyp(intcount) = CableTrayType.Name
                            intcount += 1
                            blnExists = True 'Mindestens ein Element muss vorhanden sein für blnExists = true
                        Next
                    Else
                        ' Each template name is compared with every name collected so far and
                        ' appended only if absent. Example: project A,B plus definition B,C gives
                        ' A,B,C.
                        For Each CableTrayType As CableTrayType In objMEIDELEITERSDOC
                            For Each s As String In arrayTyp
                                If CableTrayType.Name = s Then
                                    blnExists1 = True
                                    Exit For
                                End If
                            Next
                            If blnExists1 = False Then
                                ReDim Preserve arrayTyp(intcount)
                                arrayTyp(intcount) = CableTrayType.Name
                                intcount += 1
                            End If
                            ' Reset per type so one match does not block the later names.
                            blnExists1 = False
                        Next
                    End If
                End If

                If DocFirmaTemplate IsNot Nothing Then
                    'Firma
                    Dim objMEIDELEITERSDOC As New FilteredElementCollector(DocFirmaTemplate)
                    objMEIDELEITERSDOC.OfClass(GetType(CableTrayType))
                    Dim blnExists1 As Boolean = False
                    ' Same merge as for DocDefinition, now against project names plus any
                    ' definition names already added.
                    If intcount = 0 Then
                        For Each CableTrayType As CableTrayType In objMEIDELEITERSDOC
                            ReDim Preserve arrayTyp(intcount)
                            arrayTyp(intcount) = CableTrayType.Name
                            intcount += 1
                            blnExists = True 'Mindestens ein Element muss vorhanden sein für blnExists = true
                        Next
                    Else
                        For Each CableTrayType As CableTrayType In objMEIDELEITERSDOC
                            For Each s As String In arrayTyp
                                If CableTrayType.Name = s Then
                                    blnExists1 = True
                                    Exit For
                                End If
                            Next
                            If blnExists1 = False Then
                                ReDim Preserve arrayTyp(intcount)
                                arrayTyp(intcount) = CableTrayType.Name
                                intcount += 1
                            End If
                            blnExists1 = False
                        Next
                    End If
                End If


            End If
            ' blnExists is true only when at least one name was collected from any source.
            If blnExists = True Then
                ' With two or more names the user must choose; with exactly one it is taken
                ' without a dialog.
                If arrayTyp.Length > 1 Then


                    'Sort
                    Array.Sort(arrayTyp)
                    ' Cleared first so an empty value after the dialog shows that nothing was
                    ' chosen, which ends the method.
                    strFamiliyTyp = ""
                    mywpfTinTyp = New TypeSelectionWindow
                    ' Divides the cursor position by the display scale factors so the window opens
                    ' at the mouse pointer.
                    mywpfTinTyp.Left = (Windows.Forms.Cursor.Position.X / dblDisplayScallX)
                    mywpfTinTyp.Top = (Windows.Forms.Cursor.Position.Y / dblDisplayScallY)
                    mywpfTinTyp.ShowDialog()
                    If strFamiliyTyp = "" Then
                        Exit Sub
                    End If
                Else
                    strFamiliyTyp = arrayTyp(0)
                End If



                ' The chosen name may come from a template, so it is searched for among the
                ' project's own types first.
                For Each Meidetyp As CableTrayType In objMEIDELEITERS
                    If Meidetyp.Name = strFamiliyTyp Then
                        objMEIDELEITER = Meidetyp
                        Exit For
                    End If
                Next


                'testen, ob es die Leiter schonmal gibt, oder ob erst aus dem Defintionsprojekt kopiert werden soll


                If objMEIDELEITER Is Nothing Then
                    If DocDefinition IsNot Nothing Then

                        ' Reached only when the name is not yet in the project. DocDefinition is
                        ' searched before DocFirmaTemplate.
                        Dim objMEIDELEITERSDoc1 As New FilteredElementCollector(DocDefinition)
                        objMEIDELEITERSDoc1.OfClass(GetType(CableTrayType))
                        Dim intcounts As Integer = 0
                        For Each Meidetyp As CableTrayType In objMEIDELEITERSDoc1
                            If Meidetyp.Name = strFamiliyTyp Then
                                ' intcounts follows the loop position, so ElementAt(intcounts)
                                ' returns the same type as Meidetyp.
                                Dim element As Element = objMEIDELEITERSDoc1.ElementAt(intcounts)
                                Dim collector As New FilteredElementCollector(DocDefinition)
                                ' The returned id collection is cleared and then holds only the id
                                ' of the chosen type, so exactly one type is copied.
                                Dim collection As ICollection(Of ElementId) = collector.OfClass(GetType(CableTrayType)).ToElementIds()
                                collection.Clear()
                                collection.Add(objMEIDELEITERSDoc1.ElementAt(intcounts).Id)
                                ' The transaction is opened on uidoc.Document, while the copy
                                ' target is rap_Document.
                                Dim xTransaction1 As New Transaction(uidoc.Document, "Insert CopyCoduitType")
                                xTransaction1.Start()
                                Try
                                    Dim options As New CopyPasteOptions()
                                    ' Type name clashes during the copy are passed to
                                    ' CustomCopyHandler.
                                    options.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                    ElementTransformUtils.CopyElements(DocDefinition, collection, rap_Document, Transform.Identity, options)
                                Catch ex As Exception
                                    ' A failed copy only shows the message; the transaction is
                                    ' still committed, and the lookup below then finds nothing.
                                    MsgBox(ex.Message)
                                End Try
                                xTransaction1.Commit()
                                ' Only the first type with the chosen name is copied.
                                Exit For
                            End If
                            intcounts = intcounts + 1
                        Next


                        ' Looks up the copied type by name again in the project collector, so
                        ' placement uses the project's element.
                        For Each Meidetyp As CableTrayType In objMEIDELEITERS
                            If Meidetyp.Name = strFamiliyTyp Then
                                objMEIDELEITER = Meidetyp
                                Exit For
                            End If
                        Next
                        If objMEIDELEITER IsNot Nothing Then uidoc.PostRequestForElementTypePlacement(objMEIDELEITER)

                    End If
                    ' The company template is tried only when the definition document left
                    ' objMEIDELEITER empty, whether it was missing or had no such name.
                    If objMEIDELEITER Is Nothing Then
                        If DocFirmaTemplate IsNot Nothing Then

                            Dim objMEIDELEITERSDoc1 As New FilteredElementCollector(DocFirmaTemplate)
                            objMEIDELEITERSDoc1.OfClass(GetType(CableTrayType))
                            Dim intcounts As Integer = 0
                            For Each Meidetyp As CableTrayType In objMEIDELEITERSDoc1
                                If Meidetyp.Name = strFamiliyTyp Then
                                    Dim element As Element = objMEIDELEITERSDoc1.ElementAt(intcounts)
                                    Dim collector As New FilteredElementCollector(DocFirmaTemplate)
                                    Dim collection As ICollection(Of ElementId) = collector.OfClass(GetType(CableTrayType)).ToElementIds()
                                    collection.Clear()
                                    collection.Add(objMEIDELEITERSDoc1.ElementAt(intcounts).Id)
                                    Dim xTransaction1 As New Transaction(uidoc.Document, "Insert CopyCoduitType")
                                    xTransaction1.Start()
                                    Try
                                        Dim options As New CopyPasteOptions()
                                        options.SetDuplicateTypeNamesHandler(New CustomCopyHandler)
                                        ' Same single-type copy as above, with DocFirmaTemplate as
                                        ' the source.
                                        ElementTransformUtils.CopyElements(DocFirmaTemplate, collection, rap_Document, Transform.Identity, options)
                                    Catch ex As Exception
                                        MsgBox(ex.Message)
                                    End Try
                                    xTransaction1.Commit()
                                    Exit For
                                End If
                                intcounts = intcounts + 1
                            Next


                            For Each Meidetyp As CableTrayType In objMEIDELEITERS
                                If Meidetyp.Name = strFamiliyTyp Then
                                    objMEIDELEITER = Meidetyp
                                    Exit For
                                End If
                            Next
                            ' After a successful copy, placement can be posted here and again at
                            ' the common check below.
                            If objMEIDELEITER IsNot Nothing Then uidoc.PostRequestForElementTypePlacement(objMEIDELEITER)

                        End If
                    End If
                End If

                ' Common exit of the selection path. Either a type was found or copied and
                ' placement is requested, or strDialog3 is shown.
                If objMEIDELEITER IsNot Nothing Then

                    uidoc.PostRequestForElementTypePlacement(objMEIDELEITER)
                Else
                    MsgBox(strDialog3)
                    Exit Sub
                End If
            Else
                ' Reached only when no name was collected at all. The first project type is still
                ' tried, and strDialog3 is shown when there is none.
                objMEIDELEITER = objMEIDELEITERS.FirstElement
                If objMEIDELEITER IsNot Nothing Then uidoc.PostRequestForElementTypePlacement(objMEIDELEITER) Else MsgBox(strDialog3)

            End If

        Catch ex As Exception
            ' Any error in collecting, copying or placing is shown as a message box and ends the
            ' method without placement.
            MsgBox(ex.Message)
            Exit Sub
        End Try
    End Sub

#End Region

End Class
