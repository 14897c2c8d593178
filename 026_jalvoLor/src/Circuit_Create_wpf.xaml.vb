' The window restores its size and position from the local INI file, keeps them on the primary
' screen, and saves them again when it closes, along with the Left/Center adjustment choice. On
' load it finds the tin_SwitchGroup folder under the family program path. It fills five name combo
' boxes from that folder's subfolders and preselects the names saved in the global INI. It then
' fills eight offset combos with 1 to 5 and, last of all, calls SubSystemLoad. Resizing keeps four
' offset scroll areas and the symbol scroll area at fixed margins from the window edges.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Text.RegularExpressions
Imports System.IO

Partial Public Class SystemSettingsWindow
    Inherits System.Windows.Window

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub subHilfe(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

    End Sub
#Region "TextBox Validations"
    ''' <summary>
    ''' Setting Handled to True stops the typed text from reaching the box, so any input with a
    ''' non-digit character is dropped; for example "7" is kept and "7a" is rejected.
    ''' </summary>
    Private Sub IsTextNumeric(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        e.Handled = IsTextNumeric(e.Text)
    End Sub
    ''' <summary>
    ''' Returns True when at least one character is outside 0-9, so an empty string returns False
    ''' and is let through.
    ''' </summary>
    Private Shared Function IsTextNumeric(str As String) As Boolean
        'Validate for Numeric
        Dim _Regex As New Regex("[^0-9]")
        Return _Regex.IsMatch(str)
    End Function

    ''' <summary>
    ''' Works like IsTextNumeric but also lets a dot through. Only the typed characters are checked,
    ''' not the text already in the box.
    ''' </summary>
    Private Sub IsTextNumericDot(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        e.Handled = IsTextNumericDot(e.Text)
    End Sub
    Private Shared Function IsTextNumericDot(str As String) As Boolean
        'Validate for Numeric and Dot
        Dim _Regex As New Regex("[^.0-9]")
        Return _Regex.IsMatch(str)
    End Function

#End Region
    ''' <summary>
    ''' Setting Min and Max to the same value pins each scroll area to the window size minus a fixed
    ''' margin. For example, a 900 by 1200 window gives offset areas of 550 by 740 and a symbol area
    ''' 730 high.
    ''' </summary>
    Private Sub wpfTinELSwitchGroup_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        scrSystemOffset01.MaxHeight = Me.Height - 350
        scrSystemOffset01.MinHeight = Me.Height - 350
        scrSystemOffset01.MaxWidth = Me.Width - 460
        scrSystemOffset01.MinWidth = Me.Width - 460
        scrSystemOffset02.MaxHeight = Me.Height - 350
        scrSystemOffset02.MinHeight = Me.Height - 350
        scrSystemOffset02.MaxWidth = Me.Width - 460
        scrSystemOffset02.MinWidth = Me.Width - 460
        scrSystemOffset03.MaxHeight = Me.Height - 350
        scrSystemOffset03.MinHeight = Me.Height - 350
        scrSystemOffset03.MaxWidth = Me.Width - 460
        scrSystemOffset03.MinWidth = Me.Width - 460
        scrSystemOffset04.MaxHeight = Me.Height - 350
        scrSystemOffset04.MinHeight = Me.Height - 350
        scrSystemOffset04.MaxWidth = Me.Width - 460
        scrSystemOffset04.MinWidth = Me.Width - 460
        scrSystemSymbol.MinHeight = Me.Height - 170
        scrSystemSymbol.MaxHeight = Me.Height - 170
    End Sub
    Private wpSystemFrame As New WrapPanel
    Private Sub wpfTinELSwitchGroup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim objIni As New TinINI.clsINI
        Dim objScreen As Screen = Screen.PrimaryScreen
        Dim intScreenheight = objScreen.Bounds.Height
        Dim intScreenwidth = objScreen.Bounds.Width
        ' CInt on a missing or non-numeric INI value throws. The first failure skips the rest of
        ' this block, so any geometry not yet applied keeps its XAML default.
        Try
            Me.Height = CInt(objIni.funIniWertLesen(strBrowserLokalINIPath, "ELSwitchGroup", "Height"))
            If Me.Height > intScreenheight Then Me.Height = intScreenheight
            Me.Width = CInt(objIni.funIniWertLesen(strBrowserLokalINIPath, "ELSwitchGroup", "Width"))
            If Me.Width > intScreenwidth Then Me.Width = intScreenwidth
            Me.Left = CInt(objIni.funIniWertLesen(strBrowserLokalINIPath, "ELSwitchGroup", "Left"))
            ' A stored 0 is treated as unset: it becomes 20 and is written back at once.
            If Me.Left = 0 Then
                Me.Left = 20
                objIni.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "Left", CStr(Me.Left))
            End If
            ' Keeps the right edge on screen. For example, on a 1920-wide screen a 1000-wide
            ' window with Left 1500 is moved to 920.
            If Me.Left > (intScreenwidth - Me.Width) Then Me.Left = (intScreenwidth - Me.Width)
            If Me.Left < 0 Then Me.Left = 0
            Me.Top = CInt(objIni.funIniWertLesen(strBrowserLokalINIPath, "ELSwitchGroup", "Top"))
            If Me.Top = 0 Then
                Me.Top = 20
                objIni.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "Top", CStr(Me.Top))
            End If
            If Me.Top > (intScreenheight - Me.Height) Then Me.Top = (intScreenheight - Me.Height)
            If Me.Top < 0 Then Me.Top = 0
        Catch
        End Try

        subSprache("MaskewpfTinELSwitchGroup")
        Try
            ' When the folder is missing it is created empty, and the window is hidden before the
            ' message so it never shows without choices. Closing here still runs the Closed
            ' handler, which saves the current geometry.
            strSGSystemPath = objIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "tin_SwitchGroup"
            If Not Directory.Exists(strSGSystemPath) Then
                Directory.CreateDirectory(strSGSystemPath)
                Visibility = Windows.Visibility.Collapsed
                MsgBox("Error: no Family in tin_SwitchGroup")
                Me.Close()
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Me.Close()
            Exit Sub
        End Try
        'Namen
        Dim strSystemName1 = objIni.funIniWertLesen(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemName1")
        Dim strSystemName2 = objIni.funIniWertLesen(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemName2")
        Dim strSystemName3 = objIni.funIniWertLesen(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemName3")
        Dim strSystemName4 = objIni.funIniWertLesen(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemName4")
        Dim strSystemName5 = objIni.funIniWertLesen(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemName5")
        Dim OrgnalDir As New DirectoryInfo(strSGSystemPath)
        ' Subfolders whose names start with an underscore are skipped. Every other name goes into
        ' all five combos, and a combo's Text is set only when the name matches its saved value,
        ' which selects that item.
        For Each subdir As DirectoryInfo In OrgnalDir.GetDirectories
            If subdir.Name.StartsWith("_") Then
            Else
                cboSystemName1.Items.Add(subdir.Name)
                cboSystemName2.Items.Add(subdir.Name)
                cboSystemName3.Items.Add(subdir.Name)
                cboSystemName4.Items.Add(subdir.Name)
                cboSystemName5.Items.Add(subdir.Name)
                If subdir.Name = strSystemName1 Then cboSystemName1.Text = strSystemName1
                If subdir.Name = strSystemName2 Then cboSystemName2.Text = strSystemName2
                If subdir.Name = strSystemName3 Then cboSystemName3.Text = strSystemName3
                If subdir.Name = strSystemName4 Then cboSystemName4.Text = strSystemName4
                If subdir.Name = strSystemName5 Then cboSystemName5.Text = strSystemName5
            End If
        Next
        Try

            ' A combo whose saved name was not found falls back to its first folder. Any exception
            ' here is treated as a missing family and closes the window.
            If cboSystemName1.SelectedIndex < 0 Then cboSystemName1.SelectedIndex = 0
            If cboSystemName2.SelectedIndex < 0 Then cboSystemName2.SelectedIndex = 0
            If cboSystemName3.SelectedIndex < 0 Then cboSystemName3.SelectedIndex = 0
            If cboSystemName4.SelectedIndex < 0 Then cboSystemName4.SelectedIndex = 0
            If cboSystemName5.SelectedIndex < 0 Then cboSystemName5.SelectedIndex = 0
        Catch ex As Exception
            Visibility = Windows.Visibility.Collapsed
            MsgBox("Error: no Family")
            Me.Close()
            Exit Sub
        End Try

        ' Every offset combo offers 1 to 5 and starts at 1, whatever was chosen before.
        For index = 1 To 5
            cboSystemOffset01H.Items.Add(index)
            cboSystemOffset01B.Items.Add(index)
            cboSystemOffset02H.Items.Add(index)
            cboSystemOffset02B.Items.Add(index)
            cboSystemOffset03H.Items.Add(index)
            cboSystemOffset03B.Items.Add(index)
            cboSystemOffset04H.Items.Add(index)
            cboSystemOffset04B.Items.Add(index)
        Next
        cboSystemOffset01H.Text = 1
        cboSystemOffset01B.Text = 1
        cboSystemOffset02H.Text = 1
        cboSystemOffset02B.Text = 1
        cboSystemOffset03H.Text = 1
        cboSystemOffset03B.Text = 1
        cboSystemOffset04H.Text = 1
        cboSystemOffset04B.Text = 1

        ' Only the exact value "Center" selects Center. An empty, missing or other value selects
        ' Left.
        Select Case objIni.funIniWertLesen(strBrowserLokalINIPath, "ELSwitchGroup", "Adjustment")
            Case "Center"
                cmdSystemAdjustmentLeft.IsChecked = False
                cmdSystemAdjustmentCenter.IsChecked = True
            Case Else
                cmdSystemAdjustmentLeft.IsChecked = True
                cmdSystemAdjustmentCenter.IsChecked = False
        End Select

        ' Called only after the name combos, offset combos and adjustment buttons are all set.
        SubSystemLoad()
    End Sub

    ''' <summary>
    ''' Runs on every close, including the early closes from the Loaded handler. A Left or Top of 0
    ''' saved here becomes 20 on the next load.
    ''' </summary>
    Private Sub wpfTinELSwitchGroup_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim objIni As TinINI.clsINI
        objIni = New TinINI.clsINI
        objIni.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "Left", CStr(Me.Left))
        objIni.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "Top", CStr(Me.Top))
        objIni.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "Height", CStr(Me.Height))
        objIni.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "Width", CStr(Me.Width))
        If cmdSystemAdjustmentLeft.IsChecked = True Then
            objIni.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "Adjustment", "Left")
        Else
            objIni.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "Adjustment", "Center")
        End If
    End Sub

    ''' <summary>
    ''' Cancel only closes the window, but the Closed handler still saves the geometry and the
    ''' adjustment choice.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
End Class
