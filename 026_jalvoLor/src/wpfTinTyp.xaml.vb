' Lists the family types in arrayTyp and, when the user picks one, stores it in strFamiliyTyp and
' closes the window. When intPaceOnWorkPlaneShow is 1 or 2, a panel of placement toggle buttons is
' shown: 1 offers face or work plane, and 2 adds vertical face. Their starting state is read from
' an INI key, and every change is written back to it. The load, Checked and Click handlers share
' these module-level values, and closing always clears strFamilyName. Preview handlers limit typed
' text to digits, or to digits and periods.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Runtime.CompilerServices
Imports Autodesk.Revit.Creation
Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports Autodesk.Revit.DB


Partial Public Class TypeSelectionWindow

    ' The following two subs avoid entry of anything but numeric chars into the fields
    Private Sub NumericOnly(ByVal sender As Object, ByVal e As TextCompositionEventArgs)
        ' Setting Handled to True cancels the typed text. IsTextNumeric returns True when the text
        ' holds a non-digit, so "a" is blocked and "7" goes through.
        e.Handled = IsTextNumeric(e.Text)
    End Sub

    Private Shared Function IsTextNumeric(ByVal str As String) As Boolean
        ' The pattern matches any single character outside 0-9. For example, "12" gives no match
        ' (False) and "1a" gives True.
        Dim myreg As New Regex("[^0-9]")
        Return myreg.IsMatch(str)
    End Function

    ' The following two subs avoid entry of anything but numeric and period chars into the fields
    Private Sub NumericDotOnly(ByVal sender As Object, ByVal e As TextCompositionEventArgs)
        e.Handled = IsTextNumericDot(e.Text)
    End Sub

    Private Shared Function IsTextNumericDot(ByVal str As String) As Boolean
        ' Each character is checked on its own, so "3.5" passes and the number of periods is not
        ' limited.
        Dim myreg As New Regex("[^.0-9]")
        Return myreg.IsMatch(str)
    End Function
    Private Sub subHilfe(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    End Sub

    Private Sub wpfTinTyp_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim objIni As New clsINI
        Dim intI As Integer


        ' Items are added in array order. The item the user selects is later read back unchanged
        ' as the chosen type.
        For intI = 0 To arrayTyp.Length - 1 Step 1
            lstTyp.Items.Add(arrayTyp(intI))
        Next intI

        ' Any exception from setting the title is swallowed, and the window keeps its default
        ' title.
        Try
            Me.Title = strFamilyName
        Catch
        End Try

        ' Mode 1 uses the INI key "Placement" and mode 2 uses "PlacementWithVerticalFace". Any
        ' other mode hides the whole panel. An unknown or empty stored value falls back to work
        ' plane. Setting IsChecked here raises the Checked handler, which writes the value
        ' straight back, so a missing key becomes "PlaceOnWorkPlane".
        If intPaceOnWorkPlaneShow = 1 Then
            Dim strTypen As String = objIni.funIniWertLesen(strBrowserLokalINIPath, "Vorgaben", "Placement")
            If strTypen = "PlaceOnFace" Then
                cmdPlaceOnFaceHost.IsChecked = True
            Else
                cmdPlaceOnWorkPlaneHost.IsChecked = True
            End If
            cmdPlaceOnVerticalFaceHost.Visibility = Visibility.Collapsed
            stkPlane.Visibility = Visibility.Visible
        ElseIf intPaceOnWorkPlaneShow = 2 Then
            Dim strTypen As String = objIni.funIniWertLesen(strBrowserLokalINIPath, "Vorgaben", "PlacementWithVerticalFace")
            If strTypen = "PlaceOnVerticalFace" Then
                cmdPlaceOnVerticalFaceHost.IsChecked = True
            ElseIf strTypen = "PlaceOnFace" Then
                cmdPlaceOnFaceHost.IsChecked = True
            Else
                cmdPlaceOnWorkPlaneHost.IsChecked = True
            End If
            cmdPlaceOnVerticalFaceHost.Visibility = Visibility.Visible
            stkPlane.Visibility = Visibility.Visible
        Else
            stkPlane.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub lstTyp_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstTyp.SelectionChanged
        ' Any selection closes the window at once, and the selected object is converted to a
        ' string on assignment.
        strFamiliyTyp = lstTyp.SelectedItem
        Me.Close()
    End Sub

    Private Sub wpfTinTyp_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' This runs on every close, whether or not a type was chosen, so strFamilyName must be set
        ' again before the window is next shown.
        strFamilyName = ""
    End Sub

    ''' <summary>
    ''' One handler keeps the three buttons exclusive. Each If names two senders and clears the
    ''' third button; for example, the face button clears vertical face and work plane. Only the
    ''' sender stays checked, so exactly one value is written to the key that matches the current
    ''' mode.
    ''' </summary>
    Private Sub CmdPlaceOnVerticalFaceHost_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPlaceOnWorkPlaneHost.Checked, cmdPlaceOnVerticalFaceHost.Checked, cmdPlaceOnFaceHost.Checked
        If sender Is cmdPlaceOnFaceHost Or sender Is cmdPlaceOnWorkPlaneHost Then
            cmdPlaceOnVerticalFaceHost.IsChecked = False
        End If
        If sender Is cmdPlaceOnWorkPlaneHost Or sender Is cmdPlaceOnVerticalFaceHost Then
            cmdPlaceOnFaceHost.IsChecked = False
        End If
        If sender Is cmdPlaceOnFaceHost Or sender Is cmdPlaceOnVerticalFaceHost Then
            cmdPlaceOnWorkPlaneHost.IsChecked = False
        End If
        sender.IsChecked = True

        Dim objIni As New clsINI

        If intPaceOnWorkPlaneShow = 2 Then
            If cmdPlaceOnVerticalFaceHost.IsChecked Then objIni.subIniWertSchreiben(strBrowserLokalINIPath, "Vorgaben", "PlacementWithVerticalFace", "PlaceOnVerticalFace")
            If cmdPlaceOnFaceHost.IsChecked Then objIni.subIniWertSchreiben(strBrowserLokalINIPath, "Vorgaben", "PlacementWithVerticalFace", "PlaceOnFace")
            If cmdPlaceOnWorkPlaneHost.IsChecked Then objIni.subIniWertSchreiben(strBrowserLokalINIPath, "Vorgaben", "PlacementWithVerticalFace", "PlaceOnWorkPlane")
        Else
            If cmdPlaceOnFaceHost.IsChecked Then objIni.subIniWertSchreiben(strBrowserLokalINIPath, "Vorgaben", "Placement", "PlaceOnFace")
            If cmdPlaceOnWorkPlaneHost.IsChecked Then objIni.subIniWertSchreiben(strBrowserLokalINIPath, "Vorgaben", "Placement", "PlaceOnWorkPlane")

        End If
    End Sub

    ''' <summary>
    ''' Click is raised after the toggle's Checked handler has stored the placement. With a single
    ''' type there is nothing to choose, so clicking a placement button takes that type and closes
    ''' the window.
    ''' </summary>
    Private Sub CmdPlaceOnVerticalFaceHost_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPlaceOnVerticalFaceHost.Click, cmdPlaceOnWorkPlaneHost.Click, cmdPlaceOnFaceHost.Click
        If lstTyp.Items.Count = 1 Then
            strFamiliyTyp = lstTyp.Items.Item(0)
            Me.Close()
        End If
    End Sub
End Class
