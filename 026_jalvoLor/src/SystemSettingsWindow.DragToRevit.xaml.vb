' Partial-class code for a WPF settings window that starts drag-and-drop operations into Revit.
' subInsertSG_Drag finds a per-system XML file and picks the first usable Offset1 to Offset4
' section. From it, the method sets the path in strRFAName and may also set the column and row
' counts. The button handlers set strFamilyArt and strDragCommands, call subVorlageSave where
' needed, and start the same two-stage drag. The drag commands use the module fields in
' modDeklaration as shared state, so strRFAName keeps whatever value was last built. The remaining
' handlers manage text-box colouring, toggle exclusivity and tab selection.
Option Strict Off
Option Explicit On
Imports System.IO
Imports Autodesk.Revit.UI.Events
Imports Autodesk.Revit.UI
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Security

Partial Public Class SystemSettingsWindow
    Inherits System.Windows.Window

    Public Sub subInsertSG_Drag()
        Dim objXMLSetting As New TinINI.clsXML
        modDeklaration.filSGSystemLastInsertXML = Nothing
        ' The path is strBrowserLocalPath, then the separator, then "SG", then the file name of
        ' strSGSystemAktuellPath, then ".xml". With separator "\" and a current path ending in
        ' "Alpha", it gives "...\SGAlpha.xml".
        modDeklaration.filSGSystemLastInsertXML = New System.IO.FileInfo(modDeklaration.strBrowserLocalPath & modDeklaration.strTrennzeichen & "SG" & System.IO.Path.GetFileName(modDeklaration.strSGSystemAktuellPath) & ".xml")
        ' A missing file ends the method silently, with no message and no drag.
        If modDeklaration.filSGSystemLastInsertXML.Exists = False Then Exit Sub

        strSystemFrame = objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Setting", "Frame").Trim

        modDeklaration.strRFAName = ""
        ' A Frame value of "X" takes the second branch, which builds the name from the CO1-1
        ' entries. Any other value must be a frame file name in dirSGSystemFrame.
        If strSystemFrame <> "X" Then
            ' This is an exact-case string comparison, so a frame ending in ".PRB" also exits
            ' without a message.
            If System.IO.Path.GetExtension(strSystemFrame) <> ".prb" Then Exit Sub
            modDeklaration.strRFAName = modDeklaration.dirSGSystemFrame.FullName & modDeklaration.strTrennzeichen & strSystemFrame
            ' The nested checks pick the first of Offset1 to Offset4 whose trimmed Offset value is
            ' numeric. Column and row counts come from that section only. For example, if Offset1
            ' is empty and Offset2 is "150", the Offset2 branch is taken.
            If Not IsNumeric(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset1", "Offset").Trim) Then
                If Not IsNumeric(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset2", "Offset").Trim) Then
                    If Not IsNumeric(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset3", "Offset").Trim) Then
                        If Not IsNumeric(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset4", "Offset").Trim) Then
                            MsgBox("No Family in Frame")
                            Exit Sub
                        Else
                            Try
                                ' CInt throws on empty, non-numeric or out-of-range text, and the
                                ' Catch then defaults the count to 1. Fractional text is rounded,
                                ' so "2.5" becomes 2.
                                modDeklaration.intSGTotColumn = CInt(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset4", "TotColumn").Trim)
                            Catch
                                modDeklaration.intSGTotColumn = 1
                            End Try
                            Try
                                modDeklaration.intSGTotRow = CInt(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset4", "TotRow").Trim)
                            Catch
                                modDeklaration.intSGTotRow = 1
                            End Try
                        End If
                    Else
                        Try
                            modDeklaration.intSGTotColumn = CInt(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset3", "TotColumn").Trim)
                        Catch
                            modDeklaration.intSGTotColumn = 1
                        End Try
                        Try
                            modDeklaration.intSGTotRow = CInt(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset3", "TotRow").Trim)
                        Catch
                            modDeklaration.intSGTotRow = 1
                        End Try
                    End If
                Else
                    Try
                        modDeklaration.intSGTotColumn = CInt(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset2", "TotColumn").Trim)
                    Catch
                        modDeklaration.intSGTotColumn = 1
                    End Try
                    Try
                        modDeklaration.intSGTotRow = CInt(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset2", "TotRow").Trim)
                    Catch
                        modDeklaration.intSGTotRow = 1
                    End Try
                End If
            Else
                Try
                    modDeklaration.intSGTotColumn = CInt(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset1", "TotColumn").Trim)
                Catch
                    modDeklaration.intSGTotColumn = 1
                End Try
                Try
                    modDeklaration.intSGTotRow = CInt(objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset1", "TotRow").Trim)
                Catch
                    modDeklaration.intSGTotRow = 1
                End Try
            End If
        Else
            ' In this branch a section qualifies only when both its CO1-1 value and its trimmed
            ' Offset value are non-empty. The first qualifying section's CO1-1 value is appended
            ' untrimmed to strSGSystemAktuellPath plus the separator. The column and row counts
            ' are not touched here.
            Try
                modDeklaration.strRFAName = modDeklaration.strSGSystemAktuellPath & modDeklaration.strTrennzeichen
                ' VB's Or does not short-circuit, so both values are read even when the first is
                ' already empty.
                If objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset1", "CO1-1") = "" Or objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset1", "Offset").Trim = "" Then
                    If objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset2", "CO1-1") = "" Or objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset2", "Offset").Trim = "" Then
                        If objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset3", "CO1-1") = "" Or objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset3", "Offset").Trim = "" Then
                            If objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset4", "CO1-1") = "" Or objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset4", "Offset").Trim = "" Then
                                MsgBox("No Family in Frame")
                                Exit Sub
                            Else
                                modDeklaration.strRFAName = modDeklaration.strRFAName & objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset4", "CO1-1")
                            End If
                        Else
                            modDeklaration.strRFAName = modDeklaration.strRFAName & objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset3", "CO1-1")
                        End If
                    Else
                        modDeklaration.strRFAName = modDeklaration.strRFAName & objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset2", "CO1-1")
                    End If
                Else
                    modDeklaration.strRFAName = modDeklaration.strRFAName & objXMLSetting.funXMLWertLesen(modDeklaration.filSGSystemLastInsertXML.FullName, "Offset1", "CO1-1")
                End If
            Catch ex As Exception
                ' After this message, the method continues to the drag with strRFAName as built so
                ' far.
                MsgBox(ex.Message)
            End Try
        End If

        ' The module fields are set before either drag starts, so they hold this command's values
        ' for the whole drag.
        modDeklaration.strFamilyArt = ""
        modDeklaration.strDragCommands = "SGInsert"
        ' WPF's DragDrop.DoDragDrop runs modally and returns only when its drag ends. Only after
        ' that is the same path handed to Revit's UIApplication.DoDragDrop with a new
        ' clsTinDragDropSG.
        DragDrop.DoDragDrop(Me, modDeklaration.strRFAName, DragDropEffects.Copy)
        Dim dragdropSG As New clsTinDragDropSG
        UIApplication.DoDragDrop(modDeklaration.strRFAName, dragdropSG)
    End Sub

    Private Sub txtSystemOffset_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtSystemOffset01.TextChanged, txtSystemYRaster01.TextChanged, txtSystemOffset02.TextChanged, txtSystemYRaster02.TextChanged, txtSystemOffset03.TextChanged, txtSystemYRaster03.TextChanged, txtSystemOffset04.TextChanged, txtSystemYRaster04.TextChanged
        ' The conversion from Object is allowed because Option Strict is Off. All eight offset and
        ' Y-raster boxes share this handler.
        Dim txtControl As System.Windows.Controls.TextBox = sender
        If txtControl.Text = "" Then
            ' An empty box is shaded pale yellow and any content clears the shading.
            ' ConvertFromString returns Object, which is assigned to Background without a cast.
            txtControl.Background = New BrushConverter().ConvertFromString("#FFF9F9B3")
        Else
            txtControl.Background = New SolidColorBrush(Windows.Media.Colors.Transparent)
        End If
    End Sub

    Private Sub cmdSystemAdjustmentCenter_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdSystemAdjustmentCenter.Checked
        ' Clearing the other button raises its Unchecked event, not Checked, so the two handlers
        ' do not call each other back. Unchecking a button directly leaves both unchecked.
        cmdSystemAdjustmentLeft.IsChecked = False
    End Sub

    Private Sub cmdSystemAdjustmentLeft_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdSystemAdjustmentLeft.Checked
        cmdSystemAdjustmentCenter.IsChecked = False
    End Sub

    Private Sub cmdSystemCopy_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdSystemCopy.Click
        ' strRFAName is not rebuilt here, so the drag carries the path left by the last
        ' subInsertSG_Drag call.
        modDeklaration.strFamilyArt = ""
        modDeklaration.strDragCommands = "SGSystemCopy"
        DragDrop.DoDragDrop(Me, modDeklaration.strRFAName, DragDropEffects.Copy)
        Dim dragdropSG As New clsTinDragDropSG
        UIApplication.DoDragDrop(modDeklaration.strRFAName, dragdropSG)
    End Sub

    Private Sub cmdSystemReplace_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdSystemReplace.Click
        ' subVorlageSave runs with "_LastConfig" in txtSystemSave before the XML file is checked.
        ' The save therefore happens even when the method then exits.
        txtSystemSave.Text = "_LastConfig"
        subVorlageSave()

        modDeklaration.strFamilyArt = ""
        modDeklaration.strDragCommands = "SGSystemReplace"
        ' The XML path is rebuilt with the same rule as in subInsertSG_Drag. Only its existence is
        ' tested, and strRFAName is reused unchanged.
        modDeklaration.filSGSystemLastInsertXML = New System.IO.FileInfo(modDeklaration.strBrowserLocalPath & modDeklaration.strTrennzeichen & "SG" & System.IO.Path.GetFileName(modDeklaration.strSGSystemAktuellPath) & ".xml")
        If modDeklaration.filSGSystemLastInsertXML.Exists = False Then Exit Sub

        DragDrop.DoDragDrop(Me, modDeklaration.strRFAName, DragDropEffects.Copy)
        Dim dragdropSG As New clsTinDragDropSG
        UIApplication.DoDragDrop(modDeklaration.strRFAName, dragdropSG)
    End Sub

    ''' <summary>
    ''' All four offset copy buttons share this handler, and the sender is never inspected, so each
    ''' button starts the same "SGOffsetCopy" drag.
    ''' </summary>
    Private Sub cmdSystemOffset1Copy_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdSystemOffset1Copy.Click, cmdSystemOffset2Copy.Click, cmdSystemOffset3Copy.Click, cmdSystemOffset4Copy.Click
        txtSystemSave.Text = "_LastChoose"
        subVorlageSave()
        modDeklaration.strFamilyArt = ""
        modDeklaration.strDragCommands = "SGOffsetCopy"
        DragDrop.DoDragDrop(Me, modDeklaration.strRFAName, DragDropEffects.Copy)
        Dim dragdropSG As New clsTinDragDropSG
        UIApplication.DoDragDrop(modDeklaration.strRFAName, dragdropSG)
    End Sub

    Private Sub TxtSystemOffset_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtSystemOffset01.GotFocus, txtSystemOffset02.GotFocus, txtSystemOffset03.GotFocus, txtSystemOffset04.GotFocus
        ' Each offset box selects its matching tab, 01 to index 0 through 04 to index 3. The
        ' checks are independent, and at most one can match.
        If sender Is txtSystemOffset01 Then
            Me.tabSystemOffset.SelectedIndex = 0
        End If
        If sender Is txtSystemOffset02 Then
            Me.tabSystemOffset.SelectedIndex = 1
        End If
        If sender Is txtSystemOffset03 Then
            Me.tabSystemOffset.SelectedIndex = 2
        End If
        If sender Is txtSystemOffset04 Then
            Me.tabSystemOffset.SelectedIndex = 3
        End If
        ' sender.Focus() is late-bound under Option Strict Off. It puts focus back on the box
        ' after the tab selection changes.
        sender.Focus()
    End Sub

End Class
