' Code-behind for an options window that loads stored settings into its controls and writes the
' user's changes back through clsINI. The Loaded handler reads the two family folder paths from
' the file at strBrowserGlobalINIPath and every other setting from strBrowserLokalINIPath. It also
' builds six tab filter rows and binds them to lstTab. cmdOK writes the edited values back and
' also updates shared variables such as strButtonSize, so other code sees them without rereading
' the file. The Closing handler stores the placement choice on every close, and the language radio
' buttons write their value as soon as they are checked. The tab table links each row position to
' a key prefix (Alle, Ar, Hz, Lu, Sa, El), so row order is what ties a row to its keys when
' loading, resetting and saving.
Imports System.Threading.Thread
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Input

Class wpfTinOption
    ''' <summary>
    ''' Exposed through CollectionVorlagen. The instance is created once with the window and only
    ''' its contents change, so any binding to it stays attached.
    ''' </summary>
    Dim _CollectionVorlagen As New ObservableCollection(Of DataFilialFilter)
    ''' <summary>
    ''' Backing list for lstTab. Loaded and cmdTabDefoult fill it with DataTabFilter rows in the
    ''' fixed order Alle, Ar, Hz, Lu, Sa, El, and cmdTabSave turns each row's position back into
    ''' that key prefix.
    ''' </summary>
    Dim _CollectionTabFilter As New ObservableCollection(Of DataTabFilter)

    Private Sub subHilfe(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    End Sub
    'NUR ganzzahlige Zahlen zulassen
    Private Sub IsTextNumeric(sender As Object, e As TextCompositionEventArgs)
        ' Setting Handled to True stops the typed text from reaching the control, so a True result
        ' from the helper rejects the keystroke. Example: typing 7 gives no match and is accepted,
        ' while typing a or - matches and is dropped.
        e.Handled = IsTextNumeric(e.Text)
    End Sub
    ''' <summary>
    ''' Returns True when the string contains at least one character outside 0-9, and callers treat
    ''' True as "reject". An empty string has nothing to match, so it returns False.
    ''' </summary>
    Private Shared Function IsTextNumeric(str As String) As Boolean
        Dim reg = New Regex("[^0-9]")
        Return reg.IsMatch(str)
    End Function
    'NUR ganzzahlige Zahlen und Punkte zulassen
    Private Sub IsTextNumericDot(sender As Object, e As TextCompositionEventArgs)
        ' Uses the same rejection scheme as IsTextNumeric, except that a dot also passes. Each
        ' typed chunk is checked on its own, so input such as 1.2.3 gets through one character at
        ' a time.
        e.Handled = IsTextNumericDot(e.Text)
    End Sub
    Private Shared Function IsTextNumericDot(str As String) As Boolean
        ' The class [^.0-9] matches any character that is neither a dot nor a digit. Inside
        ' brackets the dot is a literal dot, not the any-character wildcard.
        Dim reg = New Regex("[^.0-9]")
        Return reg.IsMatch(str)
    End Function
    ''' <summary>
    ''' Returns the same instance on every call and has no setter. Callers can change the contents
    ''' but can never replace the list that a binding holds.
    ''' </summary>
    Public ReadOnly Property CollectionVorlagen As ObservableCollection(Of DataFilialFilter)
        Get
            Return _CollectionVorlagen
        End Get

    End Property
    ''' <summary>
    ''' Reaches the same collection as the field _CollectionTabFilter. cmdTabDefoult clears the rows
    ''' through this property and adds new ones through the field.
    ''' </summary>
    Public ReadOnly Property CollectionTabFilter As ObservableCollection(Of DataTabFilter)
        Get
            Return _CollectionTabFilter
        End Get

    End Property

    ''' <summary>
    ''' Runs on every close of the window, whether started by cmdOK, cmdCancel,
    ''' conFamilienProjektBoxPara or the window frame. Because of this, the placement choice is
    ''' written to the local file even when a Cancel discards the other edits. The radio buttons map
    ''' to the strings PlaceOnWorkPlane, PlaceOnFace and Off, which are the strings Loaded reads
    ''' back.
    ''' </summary>
    Private Sub wpfTinOption_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim myINI As New clsINI
        '***************************************
        If rdbPlaceOnWorkPlane.IsChecked = True Then
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "Vorgaben", "Placement", "PlaceOnWorkPlane")
        ElseIf rdbPlaceOnFace.IsChecked = True Then
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "Vorgaben", "Placement", "PlaceOnFace")
        Else
            ' Reached when neither of the two placement buttons above is checked, which covers
            ' rdbPlaceOff and a state with no button checked. Loaded maps Off, and any other
            ' unknown value, back to rdbPlaceOff, so the round trip stays consistent.
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "Vorgaben", "Placement", "Off")
        End If

    End Sub

    ''' <summary>
    ''' Fills every control from stored settings each time the window loads. The sections run one
    ''' after another, and only the tab table load reports its errors. The collection clears are
    ''' wrapped in empty Catch blocks, so loading continues if a clear fails.
    ''' </summary>
    Private Sub wpfTinOption_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' One clsINI instance serves every read in this handler. The path passed on each call
        ' decides which file is read.
        Dim myINI As New clsINI
        InitializeComponent()
        '************************************** CollectionVorlagen ********************
        Try
            ' Emptied on every load so a reopened window does not keep rows from an earlier load.
            ' Exceptions here are ignored.
            Me.CollectionVorlagen.Clear()
        Catch
        End Try
        'table
        Try
            ' ItemsSource is bound before any rows are added. Because the collection is
            ' observable, lstTab shows each row as it is added further down, with no second
            ' assignment.
            lstTab.ItemsSource = _CollectionTabFilter
            Me.CollectionTabFilter.Clear()
        Catch
        End Try
        '************************************** Pfade ********************
        txtFamilienProjektBox.Text = myINI.Browser_ProgrammPath_Family(strBrowserGlobalINIPath)
        ' Both family paths come from the global file, while the template path below comes from
        ' the local one. cmdOK writes each of them back to the same file it was read from.
        txtFamilienFirma.Text = myINI.Browser_ProgrammPath_Family_Firma(strBrowserGlobalINIPath)
        '****************************** TEMPLATE *********************************
        txtFirmaTemplate.Text = myINI.Browser_ProgrammPath_Template_Firma(strBrowserLokalINIPath)
        ' With no template path, the use-template flag is forced to 0 in the local file and the
        ' box is cleared, so a stored 1 without a path does not survive a load. With a path, the
        ' box is checked only when the stored value is exactly 1; a value of 0, an empty value or
        ' anything else leaves it unchecked.
        If txtFirmaTemplate.Text = "" Then
            myINI.Browser_Vorgaben_Template_Firma(strBrowserLokalINIPath) = "0"
            chkFirmaTemplate.IsChecked = False
        Else
            Dim strFirmaTemplate As String = myINI.Browser_Vorgaben_Template_Firma(strBrowserLokalINIPath)
            If strFirmaTemplate = "1" Then
                chkFirmaTemplate.IsChecked = True
            Else
                chkFirmaTemplate.IsChecked = False
            End If
        End If
        If Not txtFirmaTemplate.Text Is "" Then
            chkFirmaTemplate.IsEnabled = True
        End If
        '************************************** Sprache ********************
        Select Case strSprache
            ' Selects the button for the language held in strSprache. Setting IsChecked raises
            ' that button's Checked handler, which writes the same language back and refreshes the
            ' texts. A value outside these four cases leaves every language button unchecked.
            Case "deutsch"
                rdbDeutsch.IsChecked = True
            Case "francaise"
                rdbFrancaise.IsChecked = True
            Case "italiano"
                rdbItaliano.IsChecked = True
            Case "english"
                rdbEnglish.IsChecked = True
        End Select
        '************************************** Placement Bauteil anzeigen ********************
        Dim placement As String = myINI.funIniWertLesen(strBrowserLokalINIPath, "Vorgaben", "Placement")
        ' Anything other than the two exact strings, including an empty or missing value, selects
        ' rdbPlaceOff. This matches the Off string written by the Closing handler.
        Select Case placement
            Case "PlaceOnFace"
                rdbPlaceOnFace.IsChecked = True
            Case "PlaceOnWorkPlane"
                rdbPlaceOnWorkPlane.IsChecked = True
            Case Else
                rdbPlaceOff.IsChecked = True
        End Select
        '************************************** ButtonSize Bauteil anzeigen ********************
        txtButtonSize.Text = myINI.Browser_Vorgaben_ButtonSize(strBrowserLokalINIPath)


        '************************************** TabFilterConfig ********************
        Try
            ' Builds one row per key prefix, in the order Alle, Ar, Hz, Lu, Sa, El. Each row reads
            ' prefix+Name, prefix+On and prefix+0 through prefix+9 from the TabConfig section; for
            ' Hz the keys are HzName, HzOn, Hz0 and so on up to Hz9. cmdTabSave depends on this
            ' order because it rebuilds the prefix from the row index.
            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "AlleName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "AlleOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle9")})

            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ArName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ArOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar9")})

            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "HzName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "HzOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz9")})

            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "LuName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "LuOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu9")})

            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "SaName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "SaOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa9")})

            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ElName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ElOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El9")})
        Catch ex As Exception
            ' An exception stops the remaining rows from being added. Rows added before the
            ' failing read stay in the list, so the grid can show fewer than six rows.
            MsgBox(ex.Message)
        End Try

        ' Only an exact stored 0 unchecks the box. An empty or missing value checks it, so this
        ' option is on by default.
        If myINI.Browser_Vorgaben_FamilyTextAndImage(strBrowserLokalINIPath) = "0" Then
            chkAnzeigeFamilyTextAndImage.IsChecked = False
        Else
            chkAnzeigeFamilyTextAndImage.IsChecked = True
        End If
        ' Same rule as the option above: any value except 0, including an empty one, turns the
        ' tooltip option on.
        If myINI.Browser_Vorgaben_strAnzeigeFamilyTooltip(strBrowserLokalINIPath) = "0" Then
            chkAnzeigeFamilyTooltip.IsChecked = False
        Else
            chkAnzeigeFamilyTooltip.IsChecked = True
        End If
        '************************************************************************************
        '*************************  LiveUpdate *************************************
        Select Case myINI.funIniWertLesen(strBrowserLokalINIPath, "LiveUpdate", "online")
            ' A stored 0 selects the off button and 2 selects rdbLiveUpdateShow1. Every other
            ' value, including 1 and an empty or missing key, selects rdbLiveUpdateShowON. cmdOK
            ' writes 1, 2 or 0, so the mapping round-trips.
            Case "0"
                rdbLiveUpdateShowOff.IsChecked = True
            Case "2"
                rdbLiveUpdateShow1.IsChecked = True
            Case Else
                rdbLiveUpdateShowON.IsChecked = True
        End Select

    End Sub

    ''' <summary>
    ''' Lets the user pick the project family folder with the Windows Forms folder dialog, which
    ''' starts at the path already in the text box. Only the text box changes here; nothing is
    ''' stored until cmdOK writes it to the global file.
    ''' </summary>
    Private Sub cmdFamilienProjektBox_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFamilienProjektBox.Click

        Dim myINI As New clsINI

        Dim myPfadDlg As New System.Windows.Forms.FolderBrowserDialog
        myPfadDlg.SelectedPath = txtFamilienProjektBox.Text
        ' ShowDialog blocks until the dialog closes, and only OK copies the chosen folder into the
        ' text box. On Cancel the text stays as it was and the message held in strDialog7 is
        ' shown.
        If myPfadDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtFamilienProjektBox.Text = myPfadDlg.SelectedPath
        Else
            System.Windows.Forms.MessageBox.Show(strDialog7)
        End If

    End Sub

    ''' <summary>
    ''' Same flow as cmdFamilienProjektBox_Click, but for the company family folder in
    ''' txtFamilienFirma. The result is written to the file only by cmdOK.
    ''' </summary>
    Private Sub cmdFamilienFirma_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFamilienFirma.Click

        Dim myINI As New clsINI

        Dim myPfadDlg As New System.Windows.Forms.FolderBrowserDialog
        myPfadDlg.SelectedPath = txtFamilienFirma.Text
        If myPfadDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtFamilienFirma.Text = myPfadDlg.SelectedPath
        Else
            System.Windows.Forms.MessageBox.Show(strDialog7)
        End If

    End Sub

    ''' <summary>
    ''' Picks the template file, starting from the current path in txtFirmaTemplate. Cancel leaves
    ''' the path unchanged without a message, unlike the two folder buttons.
    ''' </summary>
    Private Sub cmdFirmaTemplate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFirmaTemplate.Click
        Dim myINI As New clsINI

        Dim myPfadDlg As New System.Windows.Forms.OpenFileDialog
        myPfadDlg.FileName = txtFirmaTemplate.Text
        ' The filter string has the form description|pattern, so the dialog lists only files
        ' ending in .rte.
        myPfadDlg.Filter = "Revit Template|*.rte"

        If myPfadDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtFirmaTemplate.Text = myPfadDlg.FileName
        End If
        If Not txtFirmaTemplate.Text Is "" Then
            chkFirmaTemplate.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Writes the edited settings back and then closes the window, which also runs the Closing
    ''' handler that stores the placement choice. Display flags and button size go to both the local
    ''' file and shared variables, so running code sees them at once. Language is not handled here
    ''' because its radio buttons write their value immediately.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        Dim myINI As New clsINI
        '................. Programm Pfade speichern ........................................

        myINI.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) = txtFamilienProjektBox.Text
        ' Each path is stored in the global file exactly as it was typed or picked. An empty text
        ' box stores an empty path.
        myINI.Browser_ProgrammPath_Family_Firma(strBrowserGlobalINIPath) = txtFamilienFirma.Text

        '...................................... TEMPLATE .................................
        myINI.Browser_ProgrammPath_Template_Firma(strBrowserLokalINIPath) = txtFirmaTemplate.Text
        ' The template flag can be 1 only when a path is present. An empty path writes 0 even if
        ' the box is checked, which is the same rule Loaded applies.
        If txtFirmaTemplate.Text = "" Then
            myINI.Browser_Vorgaben_Template_Firma(strBrowserLokalINIPath) = "0"
        Else
            If chkFirmaTemplate.IsChecked = True Then
                myINI.Browser_Vorgaben_Template_Firma(strBrowserLokalINIPath) = "1"
            Else
                myINI.Browser_Vorgaben_Template_Firma(strBrowserLokalINIPath) = "0"
            End If
        End If
        '...................................... chkAnzeigeFamilyTextAndImage.IsChecked .................................
        If chkAnzeigeFamilyTextAndImage.IsChecked = False Then
            ' The file and strAnzeigeFamilyTextAndImage get the same value: 0 when the box is
            ' unchecked and 1 otherwise. An indeterminate box does not compare equal to False, so
            ' it falls to the Else branch and counts as 1.
            myINI.Browser_Vorgaben_FamilyTextAndImage(strBrowserLokalINIPath) = "0"
            strAnzeigeFamilyTextAndImage = "0"
        Else
            myINI.Browser_Vorgaben_FamilyTextAndImage(strBrowserLokalINIPath) = "1"
            strAnzeigeFamilyTextAndImage = "1"
        End If
        '...................................... chkAnzeigeFamilyTooltip.IsChecked .................................
        If chkAnzeigeFamilyTooltip.IsChecked = False Then
            ' Same pattern for the tooltip option: the file and strAnzeigeFamilyTooltip always
            ' receive the same 0 or 1.
            myINI.Browser_Vorgaben_strAnzeigeFamilyTooltip(strBrowserLokalINIPath) = "0"
            strAnzeigeFamilyTooltip = "0"
        Else
            myINI.Browser_Vorgaben_strAnzeigeFamilyTooltip(strBrowserLokalINIPath) = "1"
            strAnzeigeFamilyTooltip = "1"
        End If
        '...............................ButtonSize..................
        strButtonSize = txtButtonSize.Text
        ' Empty or non-numeric input falls back to strButtonSizeDefault before anything is stored.
        ' Example: abc is replaced by the default, while 32 is kept as 32. IsNumeric also accepts
        ' values such as 3.5 or -4, and these pass through unchanged.
        If strButtonSize = "" Or Not IsNumeric(strButtonSize) Then strButtonSize = strButtonSizeDefault
        ' Stores the value after the check above, so an empty or non-numeric entry is replaced
        ' both in the file and in strButtonSize.
        myINI.Browser_Vorgaben_ButtonSize(strBrowserLokalINIPath) = strButtonSize
        '....................................................................................
        bolFirmaTemplateOnly = False
        ' Both shared template values are reset first. This way a path stored by an earlier OK
        ' does not carry over when the template is now cleared, missing on disk or unchecked.
        strFirmaTemplatePath = ""
        If Not txtFirmaTemplate.Text Is "" Then
            ' The shared values are set only when the file exists on disk and the box is checked.
            ' The flag written to the file above depends only on the checkbox and the path text,
            ' so the file and the shared values can differ when the file is missing.
            If IO.File.Exists(txtFirmaTemplate.Text) Then

                If chkFirmaTemplate.IsChecked = True Then
                    ' bolFirmaTemplateOnly and strFirmaTemplatePath change together: either True
                    ' with the path, or False with an empty string.
                    bolFirmaTemplateOnly = True
                    strFirmaTemplatePath = txtFirmaTemplate.Text
                Else
                    bolFirmaTemplateOnly = False
                End If
            End If


        End If
        '******************************** LiveUpdate ****************************************
        If rdbLiveUpdateShowON.IsChecked = True Then
            ' Maps the ON button to 1, rdbLiveUpdateShow1 to 2 and the off button to 0. If no
            ' button is checked, 1 is written, which Loaded reads back as ON.
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "LiveUpdate", "online", "1")
        ElseIf rdbLiveUpdateShow1.IsChecked = True Then
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "LiveUpdate", "online", "2")
        ElseIf rdbLiveUpdateShowOff.IsChecked = True Then
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "LiveUpdate", "online", "0")
        Else
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "LiveUpdate", "online", "1")
        End If
        ' Closing after all the writes means the Closing handler still runs and adds the placement
        ' value.
        Me.Close()

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ' Closes without any of cmdOK's writes. The Closing handler still stores the placement
        ' choice, and any language change has already taken effect when its radio button was
        ' checked.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Restores the tab filter table to fixed defaults in the local file, then reloads the grid
    ''' from that file. The three separate Try blocks mean a failure while writing the filters still
    ''' lets the names be written and the reload run.
    ''' </summary>
    Private Sub cmdTabDefoult_Click(sender As Object, e As RoutedEventArgs) Handles cmdTabDefoult.Click
        Dim myINI As New clsINI
        '....................................Reset Table.....................
        Try
            ' Filter index i sets the key prefix+i for every prefix, and Alle gets True at every
            ' index. Indices 0 and 9 are True for all prefixes. Index 1 is True only for Ar, 2
            ' only for Hz, 3 only for Lu, 4 only for Sa and 5 only for El. Indices 6 and 7 are
            ' True for none of these prefixes, and 8 is True for Hz, Sa and El. Example: Sa4 and
            ' Sa8 become True, while Sa5 becomes False.
            For i As Integer = 0 To 9
                Select Case i
                    Case 0
                        ' Boolean values are passed to subIniWertSchreiben here, while other
                        ' callers pass strings. The stored text is whatever that method makes of
                        ' them, and the reload later reads it back as the row's filter values.
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & i, True)

                    Case 1
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & i, False)

                    Case 2
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & i, False)

                    Case 3
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & i, False)

                    Case 4
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & i, False)

                    Case 5
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & i, True)

                    Case 6
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & i, False)

                    Case 7
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & i, False)

                    Case 8
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & i, False)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & i, True)

                    Case 9
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & i, True)
                        myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & i, True)

                End Select
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Try
            ' Each tab name is reset to its own key prefix, so the Ar row is named Ar. Every tab's
            ' On flag is set to True.
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "AlleName", "Alle")
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "AlleOn", True)
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "ArName", "Ar")
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "ArOn", True)
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "HzName", "Hz")
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "HzOn", True)
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "LuName", "Lu")
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "LuOn", True)
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "SaName", "Sa")
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "SaOn", True)
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "ElName", "El")
            myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "ElOn", True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        '....................................Reload Data.....................

        Try
            ' The reload runs after both blocks of writes, so the rows show what the file now
            ' holds. Clear goes through the property and Add through the field, but both reach the
            ' same collection that lstTab displays.
            CollectionTabFilter.Clear()
            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "AlleName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "AlleOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle9")})

            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ArName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ArOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar9")})

            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "HzName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "HzOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz9")})

            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "LuName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "LuOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu9")})

            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "SaName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "SaOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa9")})

            _CollectionTabFilter.Add(New DataTabFilter() With {.TabName = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ElName"),
                                                               .TabOn = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ElOn"),
                                                               .TabFilter00 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El0"),
                                                               .TabFilter01 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El1"),
                                                               .TabFilter02 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El2"),
                                                               .TabFilter03 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El3"),
                                                               .TabFilter04 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El4"),
                                                               .TabFilter05 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El5"),
                                                               .TabFilter06 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El6"),
                                                               .TabFilter07 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El7"),
                                                               .TabFilter08 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El8"),
                                                               .TabFilter09 = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El9")})
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the grid rows back to the TabConfig keys of the local file, then refreshes the main
    ''' window. The row index decides the key prefix: row 0 is written to the Alle keys and row 4 to
    ''' the Sa keys.
    ''' </summary>
    Private Sub cmdTabSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdTabSave.Click
        Dim myINI As New clsINI
        ' Starts empty and is set by the Select Case before the writes in each pass.
        Dim strName As String = ""
        '....................................Save.....................
        Try
            For i As Integer = 0 To lstTab.Items.Count - 1
                ' Only indices 0 to 5 set a prefix; a later index would keep the previous value of
                ' strName. Loaded and cmdTabDefoult build at most six rows.
                Select Case i
                    Case 0
                        strName = "Alle"
                    Case 1
                        strName = "Ar"

                    Case 2
                        strName = "Hz"

                    Case 3
                        strName = "Lu"

                    Case 4
                        strName = "Sa"

                    Case 5
                        strName = "El"

                End Select
                ' Items returns Object, so TabName and the other members are resolved at run time.
                ' This needs each item to expose these members, as DataTabFilter does.
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "Name", lstTab.Items(i).TabName)
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "On", lstTab.Items(i).TabOn)
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "0", lstTab.Items(i).TabFilter00)
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "1", lstTab.Items(i).TabFilter01)
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "2", lstTab.Items(i).TabFilter02)
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "3", lstTab.Items(i).TabFilter03)
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "4", lstTab.Items(i).TabFilter04)
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "5", lstTab.Items(i).TabFilter05)
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "6", lstTab.Items(i).TabFilter06)
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "7", lstTab.Items(i).TabFilter07)
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "8", lstTab.Items(i).TabFilter08)
                myINI.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", strName & "9", lstTab.Items(i).TabFilter09)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        '....................................Refresh Sprache in JalvoLor.....................

        Try
            ' Calls subSprache for the main mask MaskewpfJalvoLor. Any error here is ignored,
            ' while errors from subTabOn below are shown.
            subSprache("MaskewpfJalvoLor")
        Catch ex As Exception
        End Try
        '....................................Refresh Tabs.....................
        Try
            Dim mytinCommand As New clsTinCommands
            ' A new clsTinCommands instance is created just for this call to subTabOn, and any
            ' error it raises is shown in a message box.
            mytinCommand.subTabOn()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the language to the local file as soon as the button is checked rather than on OK, so
    ''' Cancel does not undo it. It then refreshes the tooltip and dialog texts and the texts of
    ''' this window and the main window. Any error during the refresh is swallowed. The stored
    ''' values deutsch, francaise, italiano and english are the ones Loaded matches against
    ''' strSprache.
    ''' </summary>
    Private Sub rdbDeutsch_Checked(sender As Object, e As RoutedEventArgs) Handles rdbDeutsch.Checked
        Dim myINI As New clsINI
        ' Written through Browser_Programm_Sprache to the local file. strSprache itself is not
        ' assigned in this handler.
        myINI.Browser_Programm_Sprache(strBrowserLokalINIPath) = "deutsch"
        Try
            subSpracheToolTipDialoge()
            subSprache("MaskewpfTinOption")
            subSprache("MaskewpfJalvoLor")
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Same steps as rdbDeutsch_Checked, storing francaise.
    ''' </summary>
    Private Sub rdbFrancaise_Checked(sender As Object, e As RoutedEventArgs) Handles rdbFrancaise.Checked
        Dim myINI As New clsINI
        myINI.Browser_Programm_Sprache(strBrowserLokalINIPath) = "francaise"
        Try
            subSpracheToolTipDialoge()
            subSprache("MaskewpfTinOption")
            subSprache("MaskewpfJalvoLor")
        Catch
        End Try


    End Sub
    ''' <summary>
    ''' Same steps as rdbDeutsch_Checked, storing italiano.
    ''' </summary>
    Private Sub rdbItaliano_Checked(sender As Object, e As RoutedEventArgs) Handles rdbItaliano.Checked
        Dim myINI As New clsINI
        myINI.Browser_Programm_Sprache(strBrowserLokalINIPath) = "italiano"
        Try
            subSpracheToolTipDialoge()
            subSprache("MaskewpfTinOption")
            subSprache("MaskewpfJalvoLor")
        Catch
        End Try


    End Sub
    ''' <summary>
    ''' Same steps as rdbDeutsch_Checked, storing english.
    ''' </summary>
    Private Sub rdbEnglish_Checked(sender As Object, e As RoutedEventArgs) Handles rdbEnglish.Checked

        Dim myINI As New clsINI
        myINI.Browser_Programm_Sprache(strBrowserLokalINIPath) = "english"
        Try
            subSpracheToolTipDialoge()
            subSprache("MaskewpfTinOption")
            subSprache("MaskewpfJalvoLor")
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Opens the WpfTinTranslation window without waiting for it and keeps it in the shared
    ''' variable mywpfTinTranslation, then closes this window. Edits not yet saved by cmdOK are
    ''' dropped, except language, which is already stored, and placement, which the Closing handler
    ''' still writes.
    ''' </summary>
    Private Sub conFamilienProjektBoxPara_Click(sender As Object, e As RoutedEventArgs) Handles conFamilienProjektBoxPara.Click
        mywpfTinTranslation = New WpfTinTranslation
        mywpfTinTranslation.Show()
        Me.Close()
    End Sub
End Class
