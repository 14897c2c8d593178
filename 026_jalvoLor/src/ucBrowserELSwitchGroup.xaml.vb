' Drives part of the settings window: two sets of combo pairs rebuild square grids of cells, the
' system tab is filled from INI settings, a toggle row keeps one frame selected, and two name
' combos load per-system text and images. Each offset grid is rebuilt from scratch whenever either
' combo of its pair changes, so the layout always follows the current pair of indexes. Settings
' flow through shared fields: the INI paths, the language in strSprache, the system folders and
' the current frame and default number. Loading happens only when the system tab is chosen; the
' later handlers then persist each user choice to INI or XML as it is made.
Imports System.IO
Imports TinINI
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Xml

Partial Public Class SystemSettingsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Rebuilds gridSystemOffset03 as a table of cells whose row count is the H index plus one and
    ''' column count the B index plus one; for example H index 2 and B index 1 give 3 rows by 2
    ''' columns, with six borders tagged 0 to 5.
    ''' </summary>
    Private Sub cboSystemOffset03B_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSystemOffset03B.SelectionChanged
        ' Each combo sizes one dimension, so nothing is built until both have a selection; an
        ' index of -1 also occurs while a list is being refilled.
        If cboSystemOffset03H.SelectedIndex = -1 Then Exit Sub
        If cboSystemOffset03B.SelectedIndex = -1 Then Exit Sub

        Try
            ' All three collections are emptied so no old cell or definition survives a resize; if
            ' clearing throws, the message is shown and the grid is left as it was.
            gridSystemOffset03.ColumnDefinitions.Clear()
            gridSystemOffset03.RowDefinitions.Clear()
            gridSystemOffset03.Children.Clear()
        Catch exh As Exception
            MsgBox(exh.Message)
            Exit Sub
        End Try

        gridSystemOffset03.ShowGridLines = False
        ' AllowDrop lets drag-and-drop events reach the grid and its cells.
        gridSystemOffset03.AllowDrop = True


        ' The loop is inclusive, so index 0 still yields one row; every row is a fixed 64 units
        ' high.
        For row As Integer = 0 To cboSystemOffset03H.SelectedIndex
            Dim myRow As RowDefinition = New RowDefinition

            myRow.Height = New GridLength(64)
            gridSystemOffset03.RowDefinitions.Add(myRow)

        Next

        ' Columns mirror the rows: a fixed 64 units wide, one more than the selected index.
        For column As Integer = 0 To cboSystemOffset03B.SelectedIndex
            Dim myColumn As ColumnDefinition = New ColumnDefinition
            myColumn.Width = New GridLength(64)
            gridSystemOffset03.ColumnDefinitions.Add(myColumn)
        Next

        For row As Integer = 0 To cboSystemOffset03H.SelectedIndex
            For column As Integer = 0 To cboSystemOffset03B.SelectedIndex
                Dim btnBorder As System.Windows.Controls.Border = New System.Windows.Controls.Border

                ' A 10-unit frame on each side of a 64-unit cell leaves 44 units of white inside
                ' the reddish border.
                btnBorder.BorderThickness = New Thickness(10)
                btnBorder.Background = New SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &HFF, &HFF))
                btnBorder.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(&HC7, &H70, &H70))

                ' The tag numbers cells row by row: with 3 rows and 2 columns, the cell at row 1,
                ' column 1 gets 1 * 2 + 1 = 3.
                btnBorder.Tag = row * gridSystemOffset03.ColumnDefinitions.Count + column
                gridSystemOffset03.Children.Add(btnBorder)
                Grid.SetRow(btnBorder, row)
                Grid.SetColumn(btnBorder, column)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same rebuild as the B handler, so changing either combo of the pair gives an identical
    ''' layout; keep both bodies in step when editing one.
    ''' </summary>
    Private Sub cboSystemOffset03H_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSystemOffset03H.SelectionChanged
        If cboSystemOffset03H.SelectedIndex = -1 Then Exit Sub
        If cboSystemOffset03B.SelectedIndex = -1 Then Exit Sub

        Try
            gridSystemOffset03.ColumnDefinitions.Clear()
            gridSystemOffset03.RowDefinitions.Clear()
            gridSystemOffset03.Children.Clear()
        Catch exh As Exception
            MsgBox(exh.Message)
            Exit Sub
        End Try

        gridSystemOffset03.ShowGridLines = False
        gridSystemOffset03.AllowDrop = True


        For row As Integer = 0 To cboSystemOffset03H.SelectedIndex
            Dim myRow As RowDefinition = New RowDefinition

            myRow.Height = New GridLength(64)
            gridSystemOffset03.RowDefinitions.Add(myRow)

        Next

        For column As Integer = 0 To cboSystemOffset03B.SelectedIndex
            Dim myColumn As ColumnDefinition = New ColumnDefinition
            myColumn.Width = New GridLength(64)
            gridSystemOffset03.ColumnDefinitions.Add(myColumn)
        Next

        For row As Integer = 0 To cboSystemOffset03H.SelectedIndex
            For column As Integer = 0 To cboSystemOffset03B.SelectedIndex
                Dim btnBorder As System.Windows.Controls.Border = New System.Windows.Controls.Border

                btnBorder.BorderThickness = New Thickness(10)
                btnBorder.Background = New SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &HFF, &HFF))
                btnBorder.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(&HC7, &H70, &H70))

                ' ColumnDefinitions.Count is read after the columns were rebuilt above, so it
                ' equals the B index plus one and the tags stay unique per cell.
                btnBorder.Tag = row * gridSystemOffset03.ColumnDefinitions.Count + column
                gridSystemOffset03.Children.Add(btnBorder)
                Grid.SetRow(btnBorder, row)
                Grid.SetColumn(btnBorder, column)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds gridSystemOffset04 from the 04 combo pair in the same way as the 03 grid, with the
    ''' H index setting rows and the B index setting columns.
    ''' </summary>
    Private Sub cboSystemOffset04B_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSystemOffset04B.SelectionChanged
        If cboSystemOffset04H.SelectedIndex = -1 Then Exit Sub
        If cboSystemOffset04B.SelectedIndex = -1 Then Exit Sub

        Try
            gridSystemOffset04.ColumnDefinitions.Clear()
            gridSystemOffset04.RowDefinitions.Clear()
            gridSystemOffset04.Children.Clear()
        Catch exh As Exception
            MsgBox(exh.Message)
            Exit Sub
        End Try

        gridSystemOffset04.ShowGridLines = False
        gridSystemOffset04.AllowDrop = True


        For row As Integer = 0 To cboSystemOffset04H.SelectedIndex
            Dim myRow As RowDefinition = New RowDefinition

            myRow.Height = New GridLength(64)
            gridSystemOffset04.RowDefinitions.Add(myRow)

        Next

        For column As Integer = 0 To cboSystemOffset04B.SelectedIndex
            Dim myColumn As ColumnDefinition = New ColumnDefinition
            myColumn.Width = New GridLength(64)
            gridSystemOffset04.ColumnDefinitions.Add(myColumn)
        Next

        For row As Integer = 0 To cboSystemOffset04H.SelectedIndex
            For column As Integer = 0 To cboSystemOffset04B.SelectedIndex
                Dim btnBorder As System.Windows.Controls.Border = New System.Windows.Controls.Border

                btnBorder.BorderThickness = New Thickness(10)
                btnBorder.Background = New SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &HFF, &HFF))
                btnBorder.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(&HC7, &H70, &H70))

                ' Row-major numbering: with 2 columns, the cell at row 2, column 0 gets 2 * 2 + 0
                ' = 4.
                btnBorder.Tag = row * gridSystemOffset04.ColumnDefinitions.Count + column
                gridSystemOffset04.Children.Add(btnBorder)
                Grid.SetRow(btnBorder, row)
                Grid.SetColumn(btnBorder, column)

            Next
        Next
    End Sub

    ''' <summary>
    ''' Mirror of the 04B handler so either combo of the pair triggers the same rebuild.
    ''' </summary>
    Private Sub cboSystemOffset04H_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSystemOffset04H.SelectionChanged
        If cboSystemOffset04H.SelectedIndex = -1 Then Exit Sub
        If cboSystemOffset04B.SelectedIndex = -1 Then Exit Sub

        Try
            gridSystemOffset04.ColumnDefinitions.Clear()
            gridSystemOffset04.RowDefinitions.Clear()
            gridSystemOffset04.Children.Clear()
        Catch exh As Exception
            MsgBox(exh.Message)
            Exit Sub
        End Try

        gridSystemOffset04.ShowGridLines = False
        gridSystemOffset04.AllowDrop = True


        For row As Integer = 0 To cboSystemOffset04H.SelectedIndex
            Dim myRow As RowDefinition = New RowDefinition

            myRow.Height = New GridLength(64)
            gridSystemOffset04.RowDefinitions.Add(myRow)

        Next

        For column As Integer = 0 To cboSystemOffset04B.SelectedIndex
            Dim myColumn As ColumnDefinition = New ColumnDefinition
            myColumn.Width = New GridLength(64)
            gridSystemOffset04.ColumnDefinitions.Add(myColumn)
        Next

        For row As Integer = 0 To cboSystemOffset04H.SelectedIndex
            For column As Integer = 0 To cboSystemOffset04B.SelectedIndex
                Dim btnBorder As System.Windows.Controls.Border = New System.Windows.Controls.Border

                btnBorder.BorderThickness = New Thickness(10)
                btnBorder.Background = New SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &HFF, &HFF))
                btnBorder.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(&HC7, &H70, &H70))

                btnBorder.Tag = row * gridSystemOffset04.ColumnDefinitions.Count + column
                gridSystemOffset04.Children.Add(btnBorder)
                Grid.SetRow(btnBorder, row)
                Grid.SetColumn(btnBorder, column)

            Next
        Next
    End Sub


    ''' <summary>
    ''' SelectionChanged is a bubbling routed event, so changes in combo boxes inside the tabs also
    ''' arrive here; only changes raised by the tab control itself are acted on.
    ''' </summary>
    Private Sub TabELSwitchGroup_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabELSwitchGroup.SelectionChanged
        Dim INIFile As New clsINI

        ' Guards against the handler running before these named elements have been assigned.
        If TabELSwitchGroup Is Nothing Then Exit Sub
        If stkSystem Is Nothing Then Exit Sub

        If e.Source.name = "TabELSwitchGroup" Then
            ' Only the first newly selected tab is examined, and only the system tab triggers a
            ' load.
            Select Case e.AddedItems(0).Name
                Case "TabSystem"
                    SubSystemLoad()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Fills the system tab: five show flags come from the global INI, the default system number
    ''' from the local INI, and only a shown default gets checked and makes stkSystem visible.
    ''' </summary>
    Private Sub SubSystemLoad()
        Dim INIFile As New clsINI

        ' Everything starts hidden or collapsed so that a button appears only when its flag allows
        ' it, and the stack appears only when a default is found.
        stkSystem.Visibility = Visibility.Hidden
        cmdSystem1.Visibility = Visibility.Collapsed
        cmdSystem2.Visibility = Visibility.Collapsed
        cmdSystem3.Visibility = Visibility.Collapsed
        cmdSystem4.Visibility = Visibility.Collapsed
        cmdSystem5.Visibility = Visibility.Collapsed


        ' Only the exact text "0" hides a button; any other value, including empty text, counts as
        ' shown.
        If INIFile.funIniWertLesen(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow1") = "0" Then
            chkSystemShow1.IsChecked = False
        Else
            chkSystemShow1.IsChecked = True
        End If

        If INIFile.funIniWertLesen(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow2") = "0" Then
            chkSystemShow2.IsChecked = False
        Else
            chkSystemShow2.IsChecked = True
        End If

        If INIFile.funIniWertLesen(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow3") = "0" Then
            chkSystemShow3.IsChecked = False
        Else
            chkSystemShow3.IsChecked = True
        End If

        If INIFile.funIniWertLesen(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow4") = "0" Then
            chkSystemShow4.IsChecked = False
        Else
            chkSystemShow4.IsChecked = True
        End If

        If INIFile.funIniWertLesen(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemShow5") = "0" Then
            chkSystemShow5.IsChecked = False
        Else
            chkSystemShow5.IsChecked = True
        End If

        If chkSystemShow1.IsChecked = True Then cmdSystem1.Visibility = Visibility.Visible
        If chkSystemShow2.IsChecked = True Then cmdSystem2.Visibility = Visibility.Visible
        If chkSystemShow3.IsChecked = True Then cmdSystem3.Visibility = Visibility.Visible
        If chkSystemShow4.IsChecked = True Then cmdSystem4.Visibility = Visibility.Visible
        If chkSystemShow5.IsChecked = True Then cmdSystem5.Visibility = Visibility.Visible

        ' An empty value is treated as first use: "1" is written to the local INI and used at
        ' once.
        If INIFile.funIniWertLesen(strBrowserLokalINIPath, "ELSwitchGroup", "SystemNameDefault") = "" Then
            INIFile.subIniWertSchreiben(strBrowserLokalINIPath, "ELSwitchGroup", "SystemNameDefault", "1")
            intSGSystemNameDefault = 1
        Else
            ' The value is read a second time here and converted with CInt; numbers outside 1 to 5
            ' match no case below and leave stkSystem hidden.
            intSGSystemNameDefault = CInt(INIFile.funIniWertLesen(strBrowserLokalINIPath, "ELSwitchGroup", "SystemNameDefault"))
        End If

        ' For example, a default of 3 with SystemShow3 set to "0" leaves cmdSystem3 collapsed and
        ' unchecked and stkSystem hidden.
        Select Case intSGSystemNameDefault
            Case 1
                If chkSystemShow1.IsChecked = True Then
                    cmdSystem1.IsChecked = True
                    stkSystem.Visibility = Visibility.Visible
                End If
            Case 2
                If chkSystemShow2.IsChecked = True Then
                    cmdSystem2.IsChecked = True
                    stkSystem.Visibility = Visibility.Visible
                End If
            Case 3
                If chkSystemShow3.IsChecked = True Then
                    cmdSystem3.IsChecked = True
                    stkSystem.Visibility = Visibility.Visible
                End If

            Case 4
                If chkSystemShow4.IsChecked = True Then
                    cmdSystem4.IsChecked = True
                    stkSystem.Visibility = Visibility.Visible
                End If
            Case 5
                If chkSystemShow5.IsChecked = True Then
                    cmdSystem5.IsChecked = True
                    stkSystem.Visibility = Visibility.Visible
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Makes the toggle buttons in wpSystemFrame behave like one choice: a checked button's Tag
    ''' becomes strSystemFrame and is saved to System.xml in the current system folder.
    ''' </summary>
    Public Sub subcmdSystemFrame_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim XMLFile As New clsXML
        Dim INIFile As New clsINI

        If CType(sender, System.Windows.Controls.Primitives.ToggleButton).IsChecked = True Then
            strSystemFrame = CType(sender, System.Windows.Controls.Primitives.ToggleButton).Tag
            XMLFile.funXMLWertSchreiben(strSGSystemAktuellPath & strTrennzeichen & "System.xml", "Setting", "SystemFrame", strSystemFrame)
        Else
            ' Unchecking sets "X" and writes nothing, so the XML keeps the last saved frame.
            strSystemFrame = "X"
        End If

        ' Every child is cast to ToggleButton, and each one whose Tag differs from strSystemFrame
        ' is unchecked, leaving at most the clicked button checked.
        For i As Integer = 0 To wpSystemFrame.Children.Count - 1
            Dim cmdSystemFrame As System.Windows.Controls.Primitives.ToggleButton = wpSystemFrame.Children.Item(i)
            If cmdSystemFrame.Tag = strSystemFrame Then
            Else
                cmdSystemFrame.IsChecked = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Persists the chosen system name to the global INI, then shows that system's text in the
    ''' current language and its picture.
    ''' </summary>
    Private Sub cboSystemName1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSystemName1.SelectionChanged
        Dim INIFile As New clsINI
        Dim XMLFile As New clsXML

        If cboSystemName1.SelectedIndex < 0 Then Exit Sub

        INIFile.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemName1", cboSystemName1.SelectedItem)

        Dim intSystemText As String = ""
        ' The language picks the key suffix: francaise 1, italiano 2, english 3; any other value
        ' leaves it empty, so the key read is plain "SystemText".
        Select Case strSprache

            Case "francaise"
                intSystemText = "1"

            Case "italiano"
                intSystemText = "2"

            Case "english"
                intSystemText = "3"

        End Select

        ' For example, with strSprache "italiano" the value SystemText2 is read from System.xml
        ' inside the folder named by the selected item under strSGSystemPath.
        txtSystemText1.Text = XMLFile.funXMLWertLesen(strSGSystemPath & strTrennzeichen & cboSystemName1.SelectedItem & strTrennzeichen & "System.xml", "Setting", "SystemText" & intSystemText)
        ' Empty text falls back to the label "System1".
        If txtSystemText1.Text = "" Then txtSystemText1.Text = "System1"

        ' Without a System.png the previous image stays in place, and errors while loading it are
        ' ignored, leaving the old image too.
        Try
            'Pruefen ob ein Bild Vorhanden ist
            If IO.File.Exists(strSGSystemPath & strTrennzeichen & cboSystemName1.SelectedItem & strTrennzeichen & "System.png") = True Then
                imgSystem1.Source = New BitmapImage(New Uri(strSGSystemPath & strTrennzeichen & cboSystemName1.SelectedItem & strTrennzeichen & "System.png"))
            End If
        Catch exh As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the first name combo, but for slot 2: it saves SystemName2 and fills
    ''' txtSystemText2 and imgSystem2.
    ''' </summary>
    Private Sub cboSystemName2_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSystemName2.SelectionChanged
        Dim INIFile As New clsINI

        If cboSystemName2.SelectedIndex < 0 Then Exit Sub

        INIFile.subIniWertSchreiben(strBrowserGlobalINIPath, "ELSwitchGroup", "SystemName2", cboSystemName2.SelectedItem)


        Dim XMLFile As New clsXML
        Dim intSystemText As String = ""
        Select Case strSprache

            Case "francaise"
                intSystemText = "1"

            Case "italiano"
                intSystemText = "2"

            Case "english"
                intSystemText = "3"

        End Select

        txtSystemText2.Text = XMLFile.funXMLWertLesen(strSGSystemPath & strTrennzeichen & cboSystemName2.SelectedItem & strTrennzeichen & "System.xml", "Setting", "SystemText" & intSystemText)
        ' Empty text falls back to the label "System2".
        If txtSystemText2.Text = "" Then txtSystemText2.Text = "System2"

        Try
            'Pruefen ob ein Bild Vorhanden ist
            If IO.File.Exists(strSGSystemPath & strTrennzeichen & cboSystemName2.SelectedItem & strTrennzeichen & "System.png") = True Then
                imgSystem2.Source = New BitmapImage(New Uri(strSGSystemPath & strTrennzeichen & cboSystemName2.SelectedItem & strTrennzeichen & "System.png"))
            End If
        Catch exh As Exception
        End Try
    End Sub

End Class
