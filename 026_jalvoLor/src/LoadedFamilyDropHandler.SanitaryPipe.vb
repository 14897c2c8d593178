' Lets the user pick a sanitary pipe type and starts interactive placement of it in the active
' Revit document. Pipe type names are gathered into the shared arrayTyp field from the project
' and, when the browser INI setting is "1", also from DocDefinition and DocFirmaTemplate, without
' repeating names. A chosen name that exists in the project is placed at once. Otherwise the type
' is copied into rap_Document from DocDefinition first, then from DocFirmaTemplate, and the
' project collector is searched again before placement is requested. Any exception ends the
' routine with a message box.
Imports System.Collections.Generic
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows.Input
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.UI
Imports SP = Microsoft.SharePoint.Client
Imports System.Security

Partial Public Class LoadedFamilyDropHandler
    Implements IDropHandler

    ''' <summary>
    ''' strArt is not read here. The routine either posts exactly one placement request through
    ''' uidoc, or shows a message and returns.
    ''' </summary>
    Public Sub subSaniRohrZeichnen(strArt As String, uidoc As UIDocument)

        Try

            ' Stays Nothing until a project PipeType whose name equals strFamiliyTyp is found. It
            ' decides between placing the type and copying it from a template.
            Dim ptsType As PipeType = Nothing

            Dim fcPTS As New FilteredElementCollector(uidoc.Document)
            Dim blnIstPTSStyleGeladen As Boolean = False
            ' Acts as both the next free index and the count of names in arrayTyp. ReDim Preserve
            ' with upper bound sglInc grows the array one slot at a time, so its length always
            ' equals sglInc after each add.
            Dim sglInc As Integer = 0
            Dim objINI As New clsINI 'FirmenDaten 
            'vorhandene Typen in branchentemplate und projekt ermitteln
            fcPTS.OfClass(GetType(PipeType))
            ' Project types are added without checking for duplicates, since names within one
            ' document are taken as they come.
            For Each ersteZeichnung As PipeType In fcPTS
                ReDim Preserve arrayTyp(sglInc)
                arrayTyp(sglInc) = ersteZeichnung.Name
                sglInc = sglInc + 1
                blnIstPTSStyleGeladen = True
            Next

            ' Template documents add names only when the INI value is exactly "1". Any other value
            ' limits the list to project types.
            If objINI.Browser_Projekt_FromTemplate(strBrowserLokalINIPath) = "1" Then
                If Not DocDefinition Is Nothing Then
                    Dim fcPTS_Def As New FilteredElementCollector(DocDefinition)
                    fcPTS_Def.OfClass(GetType(PipeType))
                    Dim blnExists As Boolean = False
                    ' When the project has no pipe types, template names are added directly
                    ' without a duplicate check. Only this branch marks a type as loaded, because
                    ' the dedup branch only runs once something is already in the list.
                    If sglInc = 0 Then
                        For Each ersteZeichnung As PipeType In fcPTS_Def
                            ReDim Preserve arrayTyp(sglInc)
                            arrayTyp(sglInc) = ersteZeichnung.Name
                            sglInc = sglInc + 1
                            blnIstPTSStyleGeladen = True
                        Next
                    Else
                        ' Linear scan of arrayTyp for each template type. For example, project A,B
                        ' plus DocDefinition B,C gives A,B,C, because B is skipped.
                        For Each ersteZeichnung As PipeType In fcPTS_Def
                            For Each strTypName As String In arrayTyp
                                If ersteZeichnung.Name = strTypName Then
                                    blnExists = True
                                    Exit For
                                End If
                            Next
                            If blnExists = False Then
                                ReDim Preserve arrayTyp(sglInc)
                                arrayTyp(sglInc) = ersteZeichnung.Name
                                sglInc = sglInc + 1
                            End If
                            ' Reset for each template type, so a match found for one name does not
                            ' suppress the next.
                            blnExists = False
                        Next
                    End If
                End If

                ' Same merge as for DocDefinition, now against the already combined list. This way
                ' a name from either earlier source is not added twice.
                If Not DocFirmaTemplate Is Nothing Then
                    Dim fcPTS_Firma As New FilteredElementCollector(DocFirmaTemplate)
                    fcPTS_Firma.OfClass(GetType(PipeType))
                    Dim blnExists As Boolean = False
                    If sglInc = 0 Then
                        For Each ersteZeichnung As PipeType In fcPTS_Firma
                            ReDim Preserve arrayTyp(sglInc)
                            arrayTyp(sglInc) = ersteZeichnung.Name
                            sglInc = sglInc + 1
                            blnIstPTSStyleGeladen = True
                        Next
                    Else
                        For Each ersteZeichnung As PipeType In fcPTS_Firma
                            For Each strTypName As String In arrayTyp
                                If ersteZeichnung.Name = strTypName Then
                                    blnExists = True
                                    Exit For
                                End If
                            Next
                            If blnExists = False Then
                                ReDim Preserve arrayTyp(sglInc)
                                arrayTyp(sglInc) = ersteZeichnung.Name
                                sglInc = sglInc + 1
                            End If
                            blnExists = False
                        Next
                    End If
                End If
            End If

            If blnIstPTSStyleGeladen Then
                ' With two or more names the user chooses from a sorted list. A single name is
                ' used without asking.
                If arrayTyp.Length > 1 Then
                    Array.Sort(arrayTyp)
                    ' Cleared so that an empty value after the dialog closes can be treated as
                    ' "nothing chosen", and the routine exits.
                    strFamiliyTyp = ""
                    mywpfTinTyp = New TypeSelectionWindow
                    ' The cursor position in screen pixels is divided by the display scale factors
                    ' so the dialog opens near the pointer.
                    mywpfTinTyp.Left = System.Windows.Forms.Cursor.Position.X / dblDisplayScallX
                    mywpfTinTyp.Top = System.Windows.Forms.Cursor.Position.Y / dblDisplayScallY
                    mywpfTinTyp.ShowDialog()
                    If strFamiliyTyp = "" Then
                        Exit Sub
                    End If
                Else
                    ' Exactly one name is known here, because the loaded flag guarantees at least
                    ' one entry.
                    strFamiliyTyp = arrayTyp(0)
                End If
                ' A chosen name that already exists in the project skips all copying and goes
                ' straight to placement.
                For Each pipeTyp As PipeType In fcPTS
                    If pipeTyp.Name = strFamiliyTyp Then
                        ptsType = pipeTyp
                        Exit For
                    End If
                Next
                If ptsType Is Nothing Then
                    If Not DocDefinition Is Nothing Then
                        Dim fcPTS_Def As New FilteredElementCollector(DocDefinition)
                        fcPTS_Def.OfClass(GetType(PipeType))
                        ' Counts the collector position of the current type, so ElementAt can
                        ' fetch the same element again.
                        Dim intRepeat As Integer = 0
                        For Each pipeTyp As PipeType In fcPTS_Def
                            If pipeTyp.Name = strFamiliyTyp Then
                                Dim famTypType As Element = fcPTS_Def.ElementAt(intRepeat)
                                Dim myFamFilterCollector As New FilteredElementCollector(DocDefinition)
                                ' All PipeType ids are collected and then cleared, so Ids ends up
                                ' holding only the single matching type's id.
                                Dim Ids As ICollection(Of ElementId) = _
                                myFamFilterCollector.OfClass(GetType(PipeType)).ToElementIds()
                                Ids.Clear()
                                Ids.Add(fcPTS_Def.ElementAt(intRepeat).Id)

                                ' The transaction is opened on uidoc.Document, while CopyElements
                                ' writes into rap_Document.
                                Dim t As New Transaction(uidoc.Document, "Insert CopyCoduitType")

                                t.Start()

                                Try
                                    Dim cpOps As New CopyPasteOptions()

                                    ' Supplies CustomCopyHandler to decide what happens when a
                                    ' copied type name already exists in the target.
                                    cpOps.SetDuplicateTypeNamesHandler(New CustomCopyHandler())
                                    ElementTransformUtils.CopyElements(DocDefinition, Ids, _
                                                                       rap_Document, _
                                                                       Transform.Identity, _
                                                                       cpOps)
                                Catch ex As Exception
                                    ' A failed copy is reported, but the transaction is still
                                    ' committed and the search continues.
                                    MsgBox(ex.Message)
                                End Try
                                t.Commit()
                                Exit For
                            End If
                            intRepeat = intRepeat + 1
                        Next

                        ' Looks the name up again in the project collector, so a successful copy
                        ' can be picked up as ptsType.
                        For Each pipeTyp As PipeType In fcPTS
                            If pipeTyp.Name = strFamiliyTyp Then
                                ptsType = pipeTyp
                                Exit For
                            End If
                        Next
                    End If

                Else
                    uidoc.PostRequestForElementTypePlacement(ptsType)
                    Exit Sub
                End If

                ' DocFirmaTemplate is tried only when DocDefinition is missing or yielded no
                ' matching project type after its copy.
                If ptsType Is Nothing Then
                    If Not DocFirmaTemplate Is Nothing Then
                        Dim fcPTS_Firma As New FilteredElementCollector(DocFirmaTemplate)
                        fcPTS_Firma.OfClass(GetType(PipeType))
                        Dim intRepeat As Integer = 0
                        For Each pipeTyp As PipeType In fcPTS_Firma
                            If pipeTyp.Name = strFamiliyTyp Then
                                Dim famTypType As Element = fcPTS_Firma.ElementAt(intRepeat)
                                Dim myFamFilterCollector As New FilteredElementCollector(DocFirmaTemplate)
                                Dim Ids As ICollection(Of ElementId) = _
                                myFamFilterCollector.OfClass(GetType(PipeType)).ToElementIds()
                                Ids.Clear()
                                Ids.Add(fcPTS_Firma.ElementAt(intRepeat).Id)

                                Dim t As New Transaction(uidoc.Document, "Insert CopyCoduitType")

                                t.Start()

                                Try
                                    Dim cpOps As New CopyPasteOptions()

                                    cpOps.SetDuplicateTypeNamesHandler(New CustomCopyHandler())
                                    ElementTransformUtils.CopyElements(DocFirmaTemplate, Ids, _
                                                                       rap_Document, _
                                                                       Transform.Identity, _
                                                                       cpOps)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                                t.Commit()
                                Exit For
                            End If
                            intRepeat = intRepeat + 1
                        Next

                        For Each pipeTyp As PipeType In fcPTS
                            If pipeTyp.Name = strFamiliyTyp Then
                                ptsType = pipeTyp
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' strDialog3 is shown when no source produced a project type with the chosen name.
                If Not ptsType Is Nothing Then
                    uidoc.PostRequestForElementTypePlacement(ptsType)
                Else
                    MsgBox(strDialog3)
                End If 'Zeichnung
            Else
                ' Reached when no pipe type name was gathered from any source, so FirstElement
                ' normally returns Nothing and the message is shown.
                ptsType = fcPTS.FirstElement()
                If ptsType IsNot Nothing Then
                    uidoc.PostRequestForElementTypePlacement(ptsType)
                Else
                    MsgBox(strDialog3)
                End If
            End If 'blnIstPTSStyleGeladen
        Catch ex As Exception
            ' Any unhandled error, including a failure while collecting or showing the dialog,
            ' ends the routine with only a message and no placement.
            MsgBox(ex.Message)
        End Try


    End Sub

End Class 'Public Class LoadedFamilyDropHandler
