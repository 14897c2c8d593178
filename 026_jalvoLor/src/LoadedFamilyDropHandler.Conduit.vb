' Lets the user start placing a conduit whose type name contains a given text, first bringing that
' type into the active Revit document when it is missing there. Matching type names are gathered
' into the shared arrayTyp field from the active document. When the INI flag returns "1", names
' from DocDefinition and DocFirmaTemplate are added too, without duplicates. With several
' candidates a TypeSelectionWindow is shown and the choice is read back from strFamiliyTyp; a
' single candidate is taken directly. A type absent from the active document is copied from
' DocDefinition, else from DocFirmaTemplate, and then passed to Revit's type placement request.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports TinINI
Imports System.Drawing.Printing
Imports System.Windows.Controls
Imports System.Windows
Imports Autodesk.Revit.DB.Electrical


Partial Public Class LoadedFamilyDropHandler
    Implements IDropHandler

#Region "Moveing / New Coduit Type"
    ''' <summary>
    ''' strArt is matched as a case-sensitive substring of each ConduitType name, so a short text
    ''' such as "PVC" can match several types.
    ''' </summary>
    Public Sub subElektroRohrZeichnen(ByVal strArt As String, ByVal uidoc As UIDocument)
        Try
            Dim _ipt As ConduitType = Nothing
            Dim colCopyCB As New FilteredElementCollector(uidoc.Document)
            Dim blnNewCoduitType As Boolean = False

            ' _index counts the names stored so far; each ReDim Preserve arrayTyp(_index) followed
            ' by the increment keeps arrayTyp.Length equal to _index.
            Dim _index As Integer = 0
            Dim tini As New clsINI
            colCopyCB.OfClass(GetType(ConduitType))
            For Each cb As ConduitType In colCopyCB
                If cb.Name.IndexOf(strArt) <> -1 Then
                    ' arrayTyp is a class-level field, so the first match of this call resizes it
                    ' to one slot and drops names left from an earlier call.
                    ReDim Preserve arrayTyp(_index)
                    arrayTyp(_index) = cb.Name
                    _index = _index + 1
                    blnNewCoduitType = True
                End If
            Next

            ' The template documents are searched only when this setting, read from
            ' strBrowserLokalINIPath, equals "1"; otherwise only the active document counts.
            If tini.Browser_Projekt_FromTemplate(strBrowserLokalINIPath) = "1" Then
                'Definition
                If Not DocDefinition Is Nothing Then
                    Dim colCopyCBDef As New FilteredElementCollector(DocDefinition)
                    colCopyCBDef.OfClass(GetType(ConduitType))
                    Dim blnExist As Boolean = False
                    ' With _index still 0 the array holds nothing from this call, so names are
                    ' added without a duplicate check.
                    If _index = 0 Then
                        For Each cb As ConduitType In colCopyCBDef
                            If cb.Name.IndexOf(strArt) <> -1 Then
                                ReDim Preserve arrayTyp(_index)
                                arrayTyp(_index) = cb.Name
                                _index = _index + 1
                                blnNewCoduitType = True
                            End If
                        Next
                    Else
                        ' Example: the active document gave "PVC 20"; the definition has "PVC 20"
                        ' and "PVC 25", so only "PVC 25" is appended and _index becomes 2.
                        For Each cb As ConduitType In colCopyCBDef
                            If cb.Name.IndexOf(strArt) <> -1 Then
                                For Each iname As String In arrayTyp
                                    If cb.Name = iname Then
                                        blnExist = True
                                        Exit For
                                    End If
                                Next
                                If Not blnExist Then
                                    ReDim Preserve arrayTyp(_index)
                                    arrayTyp(_index) = cb.Name
                                    _index = _index + 1
                                End If
                                ' Reset so the next candidate name is checked on its own.
                                blnExist = False
                            End If
                        Next
                    End If
                End If
                'Firmen Template
                If Not DocFirmaTemplate Is Nothing Then
                    Dim colCopyCBT As New FilteredElementCollector(DocFirmaTemplate)
                    colCopyCBT.OfClass(GetType(ConduitType))
                    Dim blnExist As Boolean = False
                    ' Here _index counts names from both earlier sources, so the duplicate check
                    ' runs whenever either of them contributed.
                    If _index = 0 Then
                        For Each cb As ConduitType In colCopyCBT
                            If cb.Name.IndexOf(strArt) <> -1 Then
                                ReDim Preserve arrayTyp(_index)
                                arrayTyp(_index) = cb.Name
                                _index = _index + 1
                                blnNewCoduitType = True
                            End If
                        Next
                    Else
                        For Each cb As ConduitType In colCopyCBT
                            If cb.Name.IndexOf(strArt) <> -1 Then
                                For Each iname As String In arrayTyp
                                    If cb.Name = iname Then
                                        blnExist = True
                                        Exit For
                                    End If
                                Next
                                If Not blnExist Then
                                    ReDim Preserve arrayTyp(_index)
                                    arrayTyp(_index) = cb.Name
                                    _index = _index + 1
                                End If
                                blnExist = False
                            End If
                        Next
                    End If
                End If
            End If

            ' The flag is set once any source contributes a name; _index is never above 0 without
            ' it.
            If blnNewCoduitType = True Then
                If arrayTyp.Length > 1 Then
                    ' Sorting gives the selection window an alphabetical list, with names from all
                    ' sources mixed.
                    Array.Sort(arrayTyp)
                    ' Cleared first so that a still empty value after ShowDialog means no type was
                    ' chosen, and the method ends without placing anything.
                    strFamiliyTyp = ""
                    mywpfTinTyp = New TypeSelectionWindow
                    ' The cursor position is divided by the display scale factors so the window
                    ' opens at the pointer.
                    mywpfTinTyp.Left = Forms.Cursor.Position.X / dblDisplayScallX
                    mywpfTinTyp.Top = Forms.Cursor.Position.Y / dblDisplayScallY
                    mywpfTinTyp.ShowDialog()
                    If strFamiliyTyp = "" Then
                        Exit Sub
                    End If
                Else
                    strFamiliyTyp = arrayTyp(0)
                End If

                ' Iterating colCopyCB again rescans the active document; a type found here needs
                ' no copy.
                For Each C As ConduitType In colCopyCB
                    If C.Name = strFamiliyTyp Then
                        _ipt = C
                        Exit For
                    End If
                Next
                If _ipt Is Nothing Then

                    If Not DocDefinition Is Nothing Then
                        Dim colCopyCBDef As New FilteredElementCollector(DocDefinition)
                        colCopyCBDef.OfClass(GetType(ConduitType))
                        Dim lastRow As Integer = 0

                        For Each cb As ConduitType In colCopyCBDef
                            If cb.Name = strFamiliyTyp Then
                                ' lastRow counts the loop position, so ElementAt(lastRow) returns
                                ' the same element as cb.
                                Dim coduitType As Element = colCopyCBDef.ElementAt(lastRow)

                                Dim fCol As New FilteredElementCollector(DocDefinition)
                                Dim ElementTypes As ICollection(Of ElementId) = fCol.OfClass(GetType(ConduitType)).ToElementIds

                                ' ToElementIds yields a collection of all conduit type ids;
                                ' clearing it and adding one id leaves a list holding only the
                                ' chosen type.
                                ElementTypes.Clear()

                                ElementTypes.Add(colCopyCBDef.ElementAt(lastRow).Id)
                                ' Revit accepts the copy only inside a transaction on the target
                                ' document, so rap_Document is expected to be the same document as
                                ' uidoc.Document.
                                Dim instransUi As New Transaction(uidoc.Document, "Insert CopyCoduitType")
                                instransUi.Start()
                                Try
                                    Dim idOptions As New CopyPasteOptions
                                    ' Type name clashes during the copy are passed to
                                    ' CustomCopyHandler.
                                    idOptions.SetDuplicateTypeNamesHandler(New CustomCopyHandler())
                                    ElementTransformUtils.CopyElements(DocDefinition, ElementTypes, rap_Document, Transform.Identity, idOptions)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                    instransUi.RollBack()
                                    Exit Sub
                                End Try
                                ' Commit runs only after a successful copy, because a failed copy
                                ' is rolled back in the Catch.
                                instransUi.Commit()
                                Exit For
                            End If
                            ' Counted only for non-matching elements, since a match leaves the
                            ' loop through Exit For.
                            lastRow = lastRow + 1
                        Next


                        ' A new collector is needed because the copied type did not exist when
                        ' colCopyCB was built; if no name matched, this search simply leaves _ipt
                        ' as Nothing.
                        colCopyCB = New FilteredElementCollector(uidoc.Document)
                        colCopyCB.OfClass(GetType(ConduitType))
                        For Each C As ConduitType In colCopyCB
                            If C.Name = strFamiliyTyp Then
                                _ipt = C
                                Exit For
                            End If
                        Next

                    End If

                End If

                ' The company template is tried only if the previous attempt left _ipt as Nothing.
                If _ipt Is Nothing Then

                    ' Same copy sequence as for the definition document, using the company
                    ' template as source.
                    If Not DocFirmaTemplate Is Nothing Then
                        Dim colCopyCBDef As New FilteredElementCollector(DocFirmaTemplate)
                        colCopyCBDef.OfClass(GetType(ConduitType))
                        Dim lastRow As Integer = 0

                        For Each cb As ConduitType In colCopyCBDef
                            If cb.Name = strFamiliyTyp Then
                                Dim coduitType As Element = colCopyCBDef.ElementAt(lastRow)

                                'Kopie Element Typen nach rap davor entfernen
                                Dim fCol As New FilteredElementCollector(DocFirmaTemplate)
                                Dim ElementTypes As ICollection(Of ElementId) = fCol.OfClass(GetType(ConduitType)).ToElementIds

                                'alle Elemente clearen
                                ElementTypes.Clear()

                                'liste füllen und aufrufen
                                ElementTypes.Add(colCopyCBDef.ElementAt(lastRow).Id)
                                Dim instransUi As New Transaction(uidoc.Document, "Insert CopyCoduitType")
                                instransUi.Start()
                                Try
                                    Dim idOptions As New CopyPasteOptions
                                    idOptions.SetDuplicateTypeNamesHandler(New CustomCopyHandler())
                                    ' A failed copy shows the error, rolls back and ends the whole
                                    ' method, so the later lookup and placement are skipped.
                                    ElementTransformUtils.CopyElements(DocFirmaTemplate, ElementTypes, rap_Document, Transform.Identity, idOptions)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                    instransUi.RollBack()
                                    Exit Sub
                                End Try
                                instransUi.Commit()
                                Exit For
                            End If
                            lastRow = lastRow + 1
                        Next


                        ' Rescan of the active document so the newly copied type can be assigned
                        ' to _ipt.
                        colCopyCB = New FilteredElementCollector(uidoc.Document)
                        colCopyCB.OfClass(GetType(ConduitType))
                        For Each C As ConduitType In colCopyCB
                            If C.Name = strFamiliyTyp Then
                                _ipt = C
                                Exit For
                            End If
                        Next

                    End If

                End If

                If Not _ipt Is Nothing Then
                    ' The placement is only queued; Revit starts it after this method returns
                    ' control, not at this line.
                    uidoc.PostRequestForElementTypePlacement(_ipt)
                Else
                    ' strDialog3 is shown when the chosen name was found in none of the searched
                    ' documents.
                    MsgBox(strDialog3)
                End If

            Else
                ' No name matched anywhere, so the first conduit type of the active document is
                ' placed regardless of its name.
                _ipt = colCopyCB.FirstElement()
                If _ipt IsNot Nothing Then
                    uidoc.PostRequestForElementTypePlacement(_ipt)
                Else
                    MsgBox(strDialog3)
                End If
            End If
            Exit Sub
        Catch ex As Exception
            ' Errors outside the copy transactions end up here as a message box, and nothing is
            ' placed.
            MsgBox(ex.Message)
        End Try
    End Sub
#End Region

End Class
