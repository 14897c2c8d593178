' Starts placing a pipe type in Revit, with the type picked by name. Pipe type names are gathered
' into the shared array arrayTyp from the active document. When the INI flag is "1", names from
' DocDefinition and DocFirmaTemplate are added without duplicates. If there are several names,
' they are sorted and a TypeSelectionWindow dialog is shown, after which strFamiliyTyp holds the
' choice. The chosen type is looked up in the active document, and if it is missing it is copied
' from DocDefinition, then from DocFirmaTemplate, into rap_Document and searched for again. The
' found type goes to PostRequestForElementTypePlacement, and errors are shown with MsgBox.
Imports System.Collections.Generic
Imports System.Linq
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports TinINI
Imports System.Windows.Interop
Imports System.Windows.Forms


Partial Public Class LoadedFamilyDropHandler
    Implements IDropHandler

#Region "FBS Nur für Linien"

    ''' <summary>
    ''' Fills arrayTyp and strFamiliyTyp, which the type selection dialog and other members of the
    ''' partial class share, so their contents change with every call.
    ''' </summary>
    Public Sub subHeizungRohrZeichnen(strArt As String, uidoc As Autodesk.Revit.UI.UIDocument)
        Try
            ' Abfrage ob loadFamily, nun kann Vorzugswert des Installationssystem 
            ' festgelegt werden. Wenn dieses nicht gesetzte wird der erste Eintrag der 
            ' Rohrart aus der Leiste (firmeneigen) genommen.

            Dim objPipeType As Autodesk.Revit.DB.Plumbing.PipeType = Nothing
            ' This collector is iterated twice, first to gather names and later to look for the
            ' chosen type, so it only sees types that already exist in the active document before
            ' any copy.
            Dim colListe1 As New FilteredElementCollector(uidoc.Document)
            Dim blnOK As Boolean = False
            Dim i As Integer = 0
            ' Reads the setting that decides whether template documents add to the list of
            ' choices.
            Dim myINIs As New TinINI.clsINI
            ' Abfrage ob Projektbrowser im Template ist ja oder Nein

            colListe1.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipeType))

            ' ReDim Preserve with index i grows the array one slot per type, so after three types
            ' arrayTyp holds exactly three names, and entries left over from an earlier call are
            ' cut away.
            For Each ele As Autodesk.Revit.DB.Plumbing.PipeType In colListe1
                ReDim Preserve arrayTyp(i)
                arrayTyp(i) = ele.Name
                i += 1
                blnOK = True
            Next
            ' Only when the INI value is exactly "1" are the definition and company template
            ' documents searched as well.
            If myINIs.Browser_Projekt_FromTemplate(strBrowserLokalINIPath) = "1" Then

                '*********************************
                'Nur für Haustechnik für Templates*
                '*********************************
                If DocDefinition IsNot Nothing Then
                    ' If the active document has no pipe types (i = 0), the names are appended
                    ' without checks, since there is nothing to clash with. Otherwise each name is
                    ' checked against arrayTyp first.
                    Dim colListeDoc1 As New FilteredElementCollector(DocDefinition)
                    colListeDoc1.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipeType))
                    Dim blnOK2 As Boolean = False
                    If i = 0 Then
                        For Each eleDoc As Autodesk.Revit.DB.Plumbing.PipeType In colListeDoc1
                            ReDim Preserve arrayTyp(i)
                            arrayTyp(i) = eleDoc.Name
                            i += 1
                            blnOK = True
                        Next
                    Else
                        ' Linear duplicate check: a template name that matches any name already in
                        ' arrayTyp is skipped, so every name appears only once in the list.
                        For Each eleDoc As Autodesk.Revit.DB.Plumbing.PipeType In colListeDoc1
                            For Each strTemp As String In arrayTyp
                                If eleDoc.Name = strTemp Then
                                    blnOK2 = True
                                    Exit For
                                End If
                            Next
                            If blnOK2 = False Then
                                ReDim Preserve arrayTyp(i)
                                arrayTyp(i) = eleDoc.Name
                                i += 1
                            Else
                            End If
                            ' The flag is reset for each template type, so one match does not
                            ' suppress the names that follow.
                            blnOK2 = False
                        Next
                    End If
                End If


                ' Runs after the DocDefinition merge, so duplicates are checked against both the
                ' active document and the definition names.
                If DocFirmaTemplate IsNot Nothing Then
                    Dim colListeFirmaTemplate1 As New FilteredElementCollector(DocFirmaTemplate)
                    colListeFirmaTemplate1.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipeType))
                    Dim blnOK2 As Boolean = False
                    If i = 0 Then
                        For Each eleFirma As Autodesk.Revit.DB.Plumbing.PipeType In colListeFirmaTemplate1
                            ReDim Preserve arrayTyp(i)
                            arrayTyp(i) = eleFirma.Name
                            i += 1
                            blnOK = True
                        Next
                    Else
                        For Each eleFirma As Autodesk.Revit.DB.Plumbing.PipeType In colListeFirmaTemplate1
                            For Each strTemp As String In arrayTyp
                                If eleFirma.Name = strTemp Then
                                    blnOK2 = True
                                    Exit For
                                End If
                            Next
                            If blnOK2 = False Then
                                ReDim Preserve arrayTyp(i)
                                arrayTyp(i) = eleFirma.Name
                                i += 1
                            Else
                            End If
                            blnOK2 = False
                        Next
                    End If
                End If
            End If

            ' blnOK is set only when the active document, or a template while the list was still
            ' empty, gave at least one name. If it stays false, the Else branch falls back to the
            ' active document's first pipe type.
            If blnOK = True Then
                If arrayTyp.Length > 1 Then
                    'sortieren des Array
                    Array.Sort(arrayTyp)
                    strFamiliyTyp = ""
                    mywpfTinTyp = New TypeSelectionWindow
                    ' Cursor.Position is in screen pixels while WPF Left/Top use scaled units, so
                    ' dividing by the display scale puts the dialog at the cursor. For example, X
                    ' = 1500 at scale 1.5 gives Left = 1000.
                    mywpfTinTyp.Left = Cursor.Position.X / dblDisplayScallX
                    mywpfTinTyp.Top = Cursor.Position.Y / dblDisplayScallY
                    mywpfTinTyp.ShowDialog()
                    ' strFamiliyTyp was cleared before the dialog. If it is still empty after the
                    ' dialog closes, no type was chosen and nothing is placed.
                    If strFamiliyTyp = "" Then
                        Exit Sub
                    End If
                Else
                    ' With exactly one name, the dialog is skipped and that name is used directly.
                    strFamiliyTyp = arrayTyp(0)
                End If

                'starte Einfügen


                For Each ele As Autodesk.Revit.DB.Plumbing.PipeType In colListe1
                    ' Only the first type whose name matches is used.
                    If ele.Name = strFamiliyTyp Then
                        objPipeType = ele
                        Exit For
                    End If
                Next
                ' The type was not found in the active document, so it must come from a template.
                ' DocDefinition is tried before DocFirmaTemplate.
                If objPipeType Is Nothing Then
                    If DocDefinition IsNot Nothing Then
                        Dim Collector1 As New FilteredElementCollector(DocDefinition)
                        Collector1.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipeType))
                        Dim count As Integer = 0
                        For Each elePipe As Autodesk.Revit.DB.Plumbing.PipeType In Collector1
                            If elePipe.Name = strFamiliyTyp Then
                                ' count follows the position of elePipe in Collector1, so
                                ' ElementAt(count) points at the same matching type.
                                Dim elem1 As Element = Collector1.ElementAt(count)
                                'Kopieren Laden
                                Dim collector As New FilteredElementCollector(DocDefinition)
                                ' The id collection from the collector is cleared and then
                                ' refilled with only the matching type's id, so CopyElements
                                ' copies exactly that one type.
                                Dim typeIds As ICollection(Of ElementId) = collector.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipeType)).ToElementIds()
                                typeIds.Clear()
                                typeIds.Add(Collector1.ElementAt(count).Id)
                                Dim tx0 As New Transaction(uidoc.Document, "Insert CopyCoduitType")
                                tx0.Start()
                                Try
                                    Dim copyOpt As New CopyPasteOptions()
                                    ' CustomCopyHandler decides what happens when the copied type
                                    ' name clashes with one already in the target.
                                    copyOpt.SetDuplicateTypeNamesHandler(New CustomCopyHandler())
                                    ElementTransformUtils.CopyElements(DocDefinition, typeIds, rap_Document, Transform.Identity, copyOpt)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                                ' Commit runs even when CopyElements fails, because the exception
                                ' is caught and only shown. The rescan below then finds nothing
                                ' and the next source is tried.
                                tx0.Commit()
                                Exit For
                            End If
                            count += 1
                        Next
                        ' A new collector is needed because colListe1 was built before the copy
                        ' and does not contain the newly copied type.
                        For Each ele1 As Autodesk.Revit.DB.Plumbing.PipeType In New FilteredElementCollector(uidoc.Document).OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipeType))
                            If ele1.Name = strFamiliyTyp Then
                                objPipeType = ele1
                                Exit For
                            End If
                        Next
                    End If
                End If
                ' The same copy-and-rescan is done with the company template, but only if
                ' DocDefinition did not give the type.
                If objPipeType Is Nothing Then
                    If DocFirmaTemplate IsNot Nothing Then
                        Dim Collector1 As New FilteredElementCollector(DocFirmaTemplate)
                        Collector1.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipeType))
                        Dim count As Integer = 0
                        For Each elePipe As Autodesk.Revit.DB.Plumbing.PipeType In Collector1
                            If elePipe.Name = strFamiliyTyp Then
                                Dim elem1 As Element = Collector1.ElementAt(count)
                                'Kopieren Laden
                                Dim collector As New FilteredElementCollector(DocFirmaTemplate)
                                Dim typeIds As ICollection(Of ElementId) = collector.OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipeType)).ToElementIds()
                                typeIds.Clear()
                                typeIds.Add(Collector1.ElementAt(count).Id)
                                Dim tx0 As New Transaction(uidoc.Document, "Insert CopyCoduitType")
                                tx0.Start()
                                Try
                                    Dim copyOpt As New CopyPasteOptions()
                                    copyOpt.SetDuplicateTypeNamesHandler(New CustomCopyHandler())
                                    ElementTransformUtils.CopyElements(DocFirmaTemplate, typeIds, rap_Document, Transform.Identity, copyOpt)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                                tx0.Commit()
                                Exit For
                            End If
                            count += 1
                        Next
                        For Each ele2 As Autodesk.Revit.DB.Plumbing.PipeType In New FilteredElementCollector(uidoc.Document).OfClass(GetType(Autodesk.Revit.DB.Plumbing.PipeType))
                            If ele2.Name = strFamiliyTyp Then
                                objPipeType = ele2
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' PostRequestForElementTypePlacement only queues the placement. Revit runs it
                ' after this method returns, and strDialog3 is shown when no type could be found
                ' or copied.
                If objPipeType IsNot Nothing Then
                    uidoc.PostRequestForElementTypePlacement(objPipeType)
                Else
                    MsgBox(strDialog3)
                End If
            Else
                ' FirstElement returns Nothing when the active document has no pipe types, which
                ' leads to the strDialog3 message.
                objPipeType = colListe1.FirstElement
                If objPipeType IsNot Nothing Then
                    uidoc.PostRequestForElementTypePlacement(objPipeType)
                Else
                    MsgBox(strDialog3)
                End If
            End If
        Catch ex As Exception
            ' Any exception that is not caught in the copy blocks ends the method with its message
            ' shown and nothing posted.
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

End Class
