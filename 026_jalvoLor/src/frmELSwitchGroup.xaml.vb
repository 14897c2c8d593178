' Code-behind handlers for five numbered system slots in the settings window, each slot having a
' name combo box, a caption text box with a matching label, a toggle button and a show check box.
' A combo selection stores the chosen system folder name in the global INI, then loads that
' folder's caption for the current language from its System.xml and its System.png picture. The
' toggle buttons work as one exclusive group: checking one stores its slot number as the default
' in the local INI and loads that slot's folder through funSGSystemLoad. Caption edits flow back
' into the same System.xml, and the show check boxes persist "1" or "0" flags to the global INI.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports TinINI

Partial Public Class SystemSettingsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Slot 3 handler. A cleared selection (index -1) exits before anything is written, so the
    ''' global INI keeps the last stored name. The language switch maps francaise to 1, italiano to
    ''' 2 and english to 3; any other strSprache value leaves the suffix empty, so the XML key read
    ''' is plain "SystemText".
    ''' </summary>
    Private Sub cboSystemName3_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSystemName3.SelectionChanged
        Dim objINI As New clsINI
        If Not cboSystemName3.SelectedIndex >= 0 Then Exit Sub
        objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemName3", CStr(cboSystemName3.SelectedItem))
        Dim objXML As New clsXML
        Dim SystemTextName As String = ""
        Select Case strSprache
            Case "francaise"
                SystemTextName = "1"
            Case "italiano"
                SystemTextName = "2"
            Case "english"
                SystemTextName = "3"
        End Select
        ' The file path is built from base path, separator, selected folder name and "System.xml";
        ' with base "C:\SG", separator "\" and item "Alpha" it becomes "C:\SG\Alpha\System.xml".
        txtSystemText3.Text = objXML.funXMLWertLesen(strSGSystemPath & strTrennzeichen & CStr(cboSystemName3.SelectedItem) & strTrennzeichen & "System.xml", "Setting", "SystemText" & SystemTextName)
        ' An empty caption falls back to "System3". Assigning Text raises
        ' txtSystemText3_TextChanged, which, once the label exists, writes this fallback back into
        ' System.xml for the current language.
        If txtSystemText3.Text = "" Then txtSystemText3.Text = "System3"
        ' Picture loading failures are swallowed. When no System.png exists, the image source is
        ' left as it was, so the previous folder's picture can stay visible.
        Try
            If File.Exists(strSGSystemPath & strTrennzeichen & CStr(cboSystemName3.SelectedItem) & strTrennzeichen & "System.png") Then imgSystem3.Source = New Imaging.BitmapImage(New Uri(strSGSystemPath & strTrennzeichen & CStr(cboSystemName3.SelectedItem) & strTrennzeichen & "System.png"))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as slot 3, using SystemName4 in the INI and "System4" as the caption fallback.
    ''' </summary>
    Private Sub cboSystemName4_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSystemName4.SelectionChanged
        Dim objINI As New clsINI
        If Not cboSystemName4.SelectedIndex >= 0 Then Exit Sub
        objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemName4", CStr(cboSystemName4.SelectedItem))
        Dim objXML As New clsXML
        Dim SystemTextName As String = ""
        Select Case strSprache
            Case "francaise"
                SystemTextName = "1"
            Case "italiano"
                SystemTextName = "2"
            Case "english"
                SystemTextName = "3"
        End Select
        txtSystemText4.Text = objXML.funXMLWertLesen(strSGSystemPath & strTrennzeichen & CStr(cboSystemName4.SelectedItem) & strTrennzeichen & "System.xml", "Setting", "SystemText" & SystemTextName)
        If txtSystemText4.Text = "" Then txtSystemText4.Text = "System4"
        Try
            If File.Exists(strSGSystemPath & strTrennzeichen & CStr(cboSystemName4.SelectedItem) & strTrennzeichen & "System.png") Then imgSystem4.Source = New Imaging.BitmapImage(New Uri(strSGSystemPath & strTrennzeichen & CStr(cboSystemName4.SelectedItem) & strTrennzeichen & "System.png"))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as slot 3, using SystemName5 in the INI and "System5" as the caption fallback.
    ''' </summary>
    Private Sub cboSystemName5_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSystemName5.SelectionChanged
        Dim objINI As New clsINI
        If Not cboSystemName5.SelectedIndex >= 0 Then Exit Sub
        objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemName5", CStr(cboSystemName5.SelectedItem))
        Dim objXML As New clsXML
        Dim SystemTextName As String = ""
        Select Case strSprache
            Case "francaise"
                SystemTextName = "1"
            Case "italiano"
                SystemTextName = "2"
            Case "english"
                SystemTextName = "3"
        End Select
        txtSystemText5.Text = objXML.funXMLWertLesen(strSGSystemPath & strTrennzeichen & CStr(cboSystemName5.SelectedItem) & strTrennzeichen & "System.xml", "Setting", "SystemText" & SystemTextName)
        If txtSystemText5.Text = "" Then txtSystemText5.Text = "System5"
        Try
            If File.Exists(strSGSystemPath & strTrennzeichen & CStr(cboSystemName5.SelectedItem) & strTrennzeichen & "System.png") Then imgSystem5.Source = New Imaging.BitmapImage(New Uri(strSGSystemPath & strTrennzeichen & CStr(cboSystemName5.SelectedItem) & strTrennzeichen & "System.png"))
        Catch
        End Try
    End Sub

#Region "cmdSystem"
    ''' <summary>
    ''' Unchecking the other four toggles makes the five act like a radio group; Checked does not
    ''' fire on unchecking, so the siblings' handlers do not run again. The default slot number goes
    ''' into both intSGSystemNameDefault and the local INI before the combo text is checked, so it
    ''' is saved even when the load is refused.
    ''' </summary>
    Private Sub cmdSystem1_Checked(sender As Object, e As RoutedEventArgs) Handles cmdSystem1.Checked
        Dim objINI As New clsINI
        cmdSystem2.IsChecked = False
        cmdSystem3.IsChecked = False
        cmdSystem4.IsChecked = False
        cmdSystem5.IsChecked = False
        intSGSystemNameDefault = 1
        objINI.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "SystemNameDefault", "1")
        ' With no system name in the combo, the handler stops after the message, and
        ' strSGSystemAktuellPath keeps its previous folder.
        If cboSystemName1.Text = "" Then
            MsgBox("Error no SystemGroup")
            Exit Sub
        End If
        ' Combo Text is used here rather than SelectedItem, and the resulting folder becomes the
        ' current system path before funSGSystemLoad reads it.
        strSGSystemAktuellPath = strSGSystemPath & strTrennzeichen & cboSystemName1.Text
        funSGSystemLoad(New DirectoryInfo(strSGSystemAktuellPath))
    End Sub

    ''' <summary>
    ''' Same as slot 1, storing default "2" and loading the folder named in cboSystemName2.
    ''' </summary>
    Private Sub cmdSystem2_Checked(sender As Object, e As RoutedEventArgs) Handles cmdSystem2.Checked
        Dim objINI As New clsINI
        cmdSystem1.IsChecked = False
        cmdSystem3.IsChecked = False
        cmdSystem4.IsChecked = False
        cmdSystem5.IsChecked = False
        intSGSystemNameDefault = 2
        objINI.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "SystemNameDefault", "2")
        If cboSystemName2.Text = "" Then
            MsgBox("Error no SystemGroup")
            Exit Sub
        End If
        strSGSystemAktuellPath = strSGSystemPath & strTrennzeichen & cboSystemName2.Text
        funSGSystemLoad(New DirectoryInfo(strSGSystemAktuellPath))
    End Sub

    ''' <summary>
    ''' Same as slot 1, storing default "3" and loading the folder named in cboSystemName3.
    ''' </summary>
    Private Sub cmdSystem3_Checked(sender As Object, e As RoutedEventArgs) Handles cmdSystem3.Checked
        Dim objINI As New clsINI
        cmdSystem1.IsChecked = False
        cmdSystem2.IsChecked = False
        cmdSystem4.IsChecked = False
        cmdSystem5.IsChecked = False
        intSGSystemNameDefault = 3
        objINI.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "SystemNameDefault", "3")
        If cboSystemName3.Text = "" Then
            MsgBox("Error no SystemGroup")
            Exit Sub
        End If
        strSGSystemAktuellPath = strSGSystemPath & strTrennzeichen & cboSystemName3.Text
        funSGSystemLoad(New DirectoryInfo(strSGSystemAktuellPath))
    End Sub

    ''' <summary>
    ''' Same as slot 1, storing default "4" and loading the folder named in cboSystemName4.
    ''' </summary>
    Private Sub cmdSystem4_Checked(sender As Object, e As RoutedEventArgs) Handles cmdSystem4.Checked
        Dim objINI As New clsINI
        cmdSystem1.IsChecked = False
        cmdSystem2.IsChecked = False
        cmdSystem3.IsChecked = False
        cmdSystem5.IsChecked = False
        intSGSystemNameDefault = 4
        objINI.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "SystemNameDefault", "4")
        If cboSystemName4.Text = "" Then
            MsgBox("Error no SystemGroup")
            Exit Sub
        End If
        strSGSystemAktuellPath = strSGSystemPath & strTrennzeichen & cboSystemName4.Text
        funSGSystemLoad(New DirectoryInfo(strSGSystemAktuellPath))
    End Sub

    ''' <summary>
    ''' Same as slot 1, storing default "5" and loading the folder named in cboSystemName5.
    ''' </summary>
    Private Sub cmdSystem5_Checked(sender As Object, e As RoutedEventArgs) Handles cmdSystem5.Checked
        Dim objINI As New clsINI
        cmdSystem1.IsChecked = False
        cmdSystem2.IsChecked = False
        cmdSystem3.IsChecked = False
        cmdSystem4.IsChecked = False
        intSGSystemNameDefault = 5
        objINI.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "SystemNameDefault", "5")
        If cboSystemName5.Text = "" Then
            MsgBox("Error no SystemGroup")
            Exit Sub
        End If
        strSGSystemAktuellPath = strSGSystemPath & strTrennzeichen & cboSystemName5.Text
        funSGSystemLoad(New DirectoryInfo(strSGSystemAktuellPath))
    End Sub
#End Region

    ''' <summary>
    ''' Mirrors the caption into the label and saves it to the selected folder's System.xml under
    ''' the language-specific key. The label check returns early while that element is not yet
    ''' assigned, which can happen when TextChanged fires during window loading.
    ''' </summary>
    Private Sub txtSystemText1_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSystemText1.TextChanged
        If lblSystem1 Is Nothing Then Exit Sub
        ' In Visual Basic string comparison Nothing equals "", so this also exits when no item is
        ' selected, and no XML path with an empty folder name is built.
        If cboSystemName1.SelectedItem = "" Then Exit Sub
        lblSystem1.Text = txtSystemText1.Text
        Dim objXML As New clsXML
        Dim SystemTextName As String = ""
        Select Case strSprache
            Case "francaise"
                SystemTextName = "1"
            Case "italiano"
                SystemTextName = "2"
            Case "english"
                SystemTextName = "3"
        End Select
        ' The write runs on every text change, so each keystroke rewrites the value in System.xml;
        ' with an unmapped language the key is plain "SystemText".
        objXML.funXMLWertSchreiben(strSGSystemPath & strTrennzeichen & CStr(cboSystemName1.SelectedItem) & strTrennzeichen & "System.xml", "Setting", "SystemText" & SystemTextName, txtSystemText1.Text)
    End Sub

    ''' <summary>
    ''' Slot 2 version of the caption save, guarded by lblSystem2 and cboSystemName2.
    ''' </summary>
    Private Sub txtSystemText2_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSystemText2.TextChanged
        If lblSystem2 Is Nothing Then Exit Sub
        If cboSystemName2.SelectedItem = "" Then Exit Sub
        lblSystem2.Text = txtSystemText2.Text
        Dim objXML As New clsXML
        Dim SystemTextName As String = ""
        Select Case strSprache
            Case "francaise"
                SystemTextName = "1"
            Case "italiano"
                SystemTextName = "2"
            Case "english"
                SystemTextName = "3"
        End Select
        objXML.funXMLWertSchreiben(strSGSystemPath & strTrennzeichen & CStr(cboSystemName2.SelectedItem) & strTrennzeichen & "System.xml", "Setting", "SystemText" & SystemTextName, txtSystemText2.Text)
    End Sub

    ''' <summary>
    ''' Slot 3 version of the caption save; it also runs when cboSystemName3_SelectionChanged fills
    ''' the text box.
    ''' </summary>
    Private Sub txtSystemText3_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSystemText3.TextChanged
        If lblSystem3 Is Nothing Then Exit Sub
        If cboSystemName3.SelectedItem = "" Then Exit Sub
        lblSystem3.Text = txtSystemText3.Text
        Dim objXML As New clsXML
        Dim SystemTextName As String = ""
        Select Case strSprache
            Case "francaise"
                SystemTextName = "1"
            Case "italiano"
                SystemTextName = "2"
            Case "english"
                SystemTextName = "3"
        End Select
        objXML.funXMLWertSchreiben(strSGSystemPath & strTrennzeichen & CStr(cboSystemName3.SelectedItem) & strTrennzeichen & "System.xml", "Setting", "SystemText" & SystemTextName, txtSystemText3.Text)
    End Sub

    ''' <summary>
    ''' Slot 4 version of the caption save; it also runs when cboSystemName4_SelectionChanged fills
    ''' the text box.
    ''' </summary>
    Private Sub txtSystemText4_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSystemText4.TextChanged
        If lblSystem4 Is Nothing Then Exit Sub
        If cboSystemName4.SelectedItem = "" Then Exit Sub
        lblSystem4.Text = txtSystemText4.Text
        Dim objXML As New clsXML
        Dim SystemTextName As String = ""
        Select Case strSprache
            Case "francaise"
                SystemTextName = "1"
            Case "italiano"
                SystemTextName = "2"
            Case "english"
                SystemTextName = "3"
        End Select
        objXML.funXMLWertSchreiben(strSGSystemPath & strTrennzeichen & CStr(cboSystemName4.SelectedItem) & strTrennzeichen & "System.xml", "Setting", "SystemText" & SystemTextName, txtSystemText4.Text)
    End Sub

    ''' <summary>
    ''' Slot 5 version of the caption save; it also runs when cboSystemName5_SelectionChanged fills
    ''' the text box.
    ''' </summary>
    Private Sub txtSystemText5_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSystemText5.TextChanged
        If lblSystem5 Is Nothing Then Exit Sub
        If cboSystemName5.SelectedItem = "" Then Exit Sub
        lblSystem5.Text = txtSystemText5.Text
        Dim objXML As New clsXML
        Dim SystemTextName As String = ""
        Select Case strSprache
            Case "francaise"
                SystemTextName = "1"
            Case "italiano"
                SystemTextName = "2"
            Case "english"
                SystemTextName = "3"
        End Select
        objXML.funXMLWertSchreiben(strSGSystemPath & strTrennzeichen & CStr(cboSystemName5.SelectedItem) & strTrennzeichen & "System.xml", "Setting", "SystemText" & SystemTextName, txtSystemText5.Text)
    End Sub

    ''' <summary>
    ''' One handler serves both Checked and Unchecked, so every transition is persisted. IsChecked
    ''' is a nullable Boolean; an indeterminate Nothing state takes the Else branch and stores "0".
    ''' These flags go to the global INI, while the default slot number goes to the local INI.
    ''' </summary>
    Private Sub chkSystemShow1_Checked(sender As Object, e As RoutedEventArgs) Handles chkSystemShow1.Checked, chkSystemShow1.Unchecked
        Dim objINI As New clsINI
        If chkSystemShow1.IsChecked Then
            objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow1", "1")
        Else
            objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow1", "0")
        End If
    End Sub

    ''' <summary>
    ''' Slot 2 show flag, stored as SystemShow2 with "1" or "0".
    ''' </summary>
    Private Sub chkSystemShow2_Checked(sender As Object, e As RoutedEventArgs) Handles chkSystemShow2.Checked, chkSystemShow2.Unchecked
        Dim objINI As New clsINI
        If chkSystemShow2.IsChecked Then
            objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow2", "1")
        Else
            objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow2", "0")
        End If
    End Sub

    ''' <summary>
    ''' Slot 3 show flag, stored as SystemShow3 with "1" or "0".
    ''' </summary>
    Private Sub chkSystemShow3_Checked(sender As Object, e As RoutedEventArgs) Handles chkSystemShow3.Checked, chkSystemShow3.Unchecked
        Dim objINI As New clsINI
        If chkSystemShow3.IsChecked Then
            objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow3", "1")
        Else
            objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow3", "0")
        End If
    End Sub

    ''' <summary>
    ''' Slot 4 show flag, stored as SystemShow4 with "1" or "0".
    ''' </summary>
    Private Sub chkSystemShow4_Checked(sender As Object, e As RoutedEventArgs) Handles chkSystemShow4.Checked, chkSystemShow4.Unchecked
        Dim objINI As New clsINI
        If chkSystemShow4.IsChecked Then
            objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow4", "1")
        Else
            objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow4", "0")
        End If
    End Sub

    ''' <summary>
    ''' Slot 5 show flag, stored as SystemShow5 with "1" or "0".
    ''' </summary>
    Private Sub chkSystemShow5_Checked(sender As Object, e As RoutedEventArgs) Handles chkSystemShow5.Checked, chkSystemShow5.Unchecked
        Dim objINI As New clsINI
        If chkSystemShow5.IsChecked Then
            objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow5", "1")
        Else
            objINI.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow5", "0")
        End If
    End Sub
End Class
