' Starts and stops a Revit add-in: it prepares settings, checks licences and updates, then builds
' a ribbon button and a dockable pane before hooking view and document events. OnStartup resolves
' the local and global INI paths and the family folder, asking the user for folders when needed,
' fills in missing INI defaults, and stores the results in shared fields that the handlers read
' later. ViewActivated keeps rap_Document current. The DocumentOpened and DocumentCreated handlers
' then use it, once per bolDocTempLoad request, to open definition and company templates and
' collect type and schedule names for the pane. DocumentChanged records added element ids and
' either posts Escape keys or starts a worker thread that types placement shortcuts. OnShutdown
' empties the Temp\PRB folder used for downloads and template copies, and closes the definition
' document.
Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports System.Diagnostics
Imports TinINI
Imports System.Threading
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Image = System.Windows.Controls.Image
Imports System.Windows
Imports System.Windows.Forms
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Events
Imports Autodesk.Revit.UI.Events
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.DB.Mechanical
Imports System.Runtime.InteropServices

''' <summary>
''' Revit creates this class when it loads the add-in, calls OnStartup once, and calls OnShutdown
''' when it closes. Everything else here runs from the Revit events that OnStartup registers.
''' </summary>
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
<Journaling(JournalingMode.NoCommandData)>
Public Class clsStart
    Implements IExternalApplication

    ''' <summary>
    ''' Win32 message code for a key press (0x100). DocumentChanged posts it to Revit's main window
    ''' together with the Escape key.
    ''' </summary>
    Const WM_KEYDOWN As Integer = 256

    ''' <summary>
    ''' Win32 PostMessage, ANSI entry point. It places the message in the window's queue and returns
    ''' at once without waiting for it to be handled, so it can be called from inside a Revit event
    ''' without blocking that event.
    ''' </summary>
    Public Declare Function PostMessage Lib "USER32" Alias "PostMessageA" (ByVal hWnd As IntPtr,
    ByVal wMsg As Integer,
    ByVal wParam As Integer,
    ByVal lParam As Integer) _
    As IntPtr

    ''' <summary>
    ''' Win32 SendMessage, ANSI entry point. Unlike PostMessage, it blocks until the target window
    ''' procedure has handled the message.
    ''' </summary>
    Public Declare Function SendMessage Lib "USER32" Alias "SendMessageA" (ByVal hWnd As IntPtr,
    ByVal wMsg As Integer,
    ByVal wParam As Integer,
    ByVal lParam As Integer) _
    As IntPtr

    ''' <summary>
    ''' Order matters here. Paths and INI defaults are settled first, then licence, update and
    ''' shortcut setup, then the ribbon and pane, and event handlers come last. Any Cancelled
    ''' return skips all later steps.
    ''' </summary>
    ''' <summary>
    ''' Runs one start-up step that needs WPF. Where WPF is missing (Mono) that step fails alone:
    ''' its error is shown and start-up goes on to the next step.
    ''' </summary>
    Private Shared Sub subWpf(schritt As Action)
        ' Only exceptions thrown while the action itself runs are caught here. A window that the
        ' action opens with Show keeps running on its own after the action returns, so errors
        ' raised later inside that window are not caught here.
        Try
            schritt()
        Catch ex As Exception
            ' The caller is not told that the step failed. Anything the action should have set,
            ' such as a button image, the pane or mywpfJalvoLor, may therefore still be unset when
            ' later steps use it.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the shared paths, the button size and the family folder that the rest of the add-in
    ''' reads. These are complete only after a Succeeded return; each Return Cancelled leaves later
    ''' fields, the ribbon or the event hooks unset. Many steps only show a message box on error and
    ''' carry on, so a Succeeded result does not mean every step worked.
    ''' </summary>
    Function OnStartup(application As Autodesk.Revit.UI.UIControlledApplication) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalApplication.OnStartup
        ' One clsINI instance serves both INI files. Each property or read/write call is given the
        ' local or the global INI path as its argument, and that choice decides which file is
        ' used.
        Dim mytinINIGlobal As New TinINI.clsINI

        ' Per-user settings folder: ApplicationData, then strProjectBoxName, then "RV20" followed
        ' by the version number. For example, version "23" gives a folder ending in RV2023.
        strBrowserLocalPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & strTrennzeichen & strProjectBoxName & "\RV20" & strProjectBoxVersionNummer
        ' The local INI holds the per-user choices read in this method: template folder, button
        ' size, tab configuration, live-update mode and company-template settings. The global INI
        ' path is read from it next.
        strBrowserLokalINIPath = strBrowserLocalPath & strTrennzeichen & "ProjektBoxLokal.ini"

        ' The language and its messages: the folder checks below show strDialog19, 20, 21 and 2.
        subSpracheToolTipDialoge()

        ' Both stay "" when the registry read below throws, because its empty Catch lets start-up
        ' go on.
        Dim strFamilienVerzeichnis As String = ""
        Dim strVorlagenVerzeichnis As String = ""

        Try
            ' Registry.GetValue returns the default "" when the value is missing and Nothing when
            ' the key is missing. In both cases the concatenation still yields a string, namely
            ' just the "\Familien\DE" or "\Vorlage\DE" suffix with no data folder in front of it.
            strFamilienVerzeichnis = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\RALDERIO\REVIT\20" & strProjectBoxVersionNummer, "DataDir", "") & "\Familien\DE"
            strVorlagenVerzeichnis = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\RALDERIO\REVIT\20" & strProjectBoxVersionNummer, "DataDir", "") & "\Vorlage\DE"
        Catch ex As Exception
        End Try

        ' The global INI lives in the folder that the local INI stores as its template folder. The
        ' file name ProjektBoxGlobal.ini is always appended to that folder.
        strBrowserGlobalINIPath = mytinINIGlobal.Browser_ProgrammPath_Vorlagen(strBrowserLokalINIPath) & strTrennzeichen & "ProjektBoxGlobal.ini"

        ' The result equals the separator plus the file name only when the stored template folder
        ' was empty, for example on a first start. In that case the registry template folder is
        ' used and written back through the same property.
        If strBrowserGlobalINIPath = strTrennzeichen & "ProjektBoxGlobal.ini" Then
            strBrowserGlobalINIPath = strVorlagenVerzeichnis & strTrennzeichen & "ProjektBoxGlobal.ini"
            mytinINIGlobal.Browser_ProgrammPath_Vorlagen(strBrowserLokalINIPath) = strVorlagenVerzeichnis
        End If

        ' FileInfo caches the file state when Exists is first read, so the checks below see the
        ' state at this moment.
        Dim myFile As New FileInfo(strBrowserGlobalINIPath)

        If Not myFile.Exists And Not strBrowserGlobalINIPath = "" Then
        Else
            ' From here on the global INI is absent. The user may pick a folder, but only a folder
            ' that already contains ProjektBoxGlobal.ini is accepted. Such a folder becomes both
            ' the stored template folder and strBrowserGlobalINIPath. Any other outcome clears the
            ' stored folder and cancels start-up.
            If myFile.Exists = False Then
                If MsgBox(strDialog19 & "Vorlage Verzeichnis wurde nicht gefunden!", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                    Dim dlgTinFolders As New FolderBrowserDialog
                    ' The dialog starts in the public documents folder. Its description is
                    ' strDialog20 followed by a fixed German prompt, matching how strDialog19
                    ' prefixes the message box text.
                    dlgTinFolders.SelectedPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments)
                    dlgTinFolders.Description = strDialog20 & "Bitte Vorlage Verzeichnis auswählen"

                    If dlgTinFolders.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                        If IO.File.Exists(dlgTinFolders.SelectedPath & strTrennzeichen & "ProjektBoxGlobal.ini") Then
                            mytinINIGlobal.Browser_ProgrammPath_Vorlagen(strBrowserLokalINIPath) = dlgTinFolders.SelectedPath
                            strBrowserGlobalINIPath = dlgTinFolders.SelectedPath & strTrennzeichen & "ProjektBoxGlobal.ini"

                        Else
                            ' Storing "" here means that on the next start the stored folder reads
                            ' as empty again, so the registry fallback above is tried again.
                            mytinINIGlobal.Browser_ProgrammPath_Vorlagen(strBrowserLokalINIPath) = ""
                            Return Autodesk.Revit.UI.Result.Cancelled
                        End If

                    Else
                        System.Windows.Forms.MessageBox.Show("keine Auswahl")
                        mytinINIGlobal.Browser_ProgrammPath_Vorlagen(strBrowserLokalINIPath) = ""
                        Return Autodesk.Revit.UI.Result.Cancelled

                    End If

                Else
                    ' Pressing Cancel in the message box ends start-up without changing the local
                    ' INI.
                    Return Autodesk.Revit.UI.Result.Cancelled
                End If

            End If
        End If

        ' The family folder stored in the global INI decides the default button size: 42 when a
        ' _Definition_CH.prb file is present there, 60 otherwise. With version "23" the file
        ' looked for is 2023_Definition_CH.prb. This check reads the INI value before the registry
        ' fallback for the family folder is applied below.
        If File.Exists(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_CH.prb") Then
            strButtonSizeDefault = "42"
        Else
            strButtonSizeDefault = "60"
        End If
        ' A saved size takes precedence over the default computed above.
        strButtonSize = mytinINIGlobal.Browser_Vorgaben_ButtonSize(strBrowserLokalINIPath)

        ' An empty or non-numeric entry, such as "abc", is replaced by the default and written
        ' back. After this block strButtonSize always holds a numeric string.
        If strButtonSize = "" Or Not IsNumeric(strButtonSize) Then
            strButtonSize = strButtonSizeDefault
            mytinINIGlobal.Browser_Vorgaben_ButtonSize(strBrowserLokalINIPath) = strButtonSizeDefault
        End If

        ' The family folder comes from the global INI. An empty entry falls back to the registry
        ' folder, and that fallback is stored in the global INI.
        strBrowserFamilyPath = mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath)
        If strBrowserFamilyPath = "" Then
            strBrowserFamilyPath = strFamilienVerzeichnis
            mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) = strFamilienVerzeichnis
        End If
        ' A family folder that does not exist starts the same choose-or-cancel flow as the
        ' template folder. Unlike that flow, any chosen folder is accepted here without checking
        ' its contents.
        If Not IO.Directory.Exists(strBrowserFamilyPath) Then
            If MsgBox(strDialog19 & "Familien Verzeichnis wurde nicht gefunden!", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                Dim dlgTinFolders As New FolderBrowserDialog
                dlgTinFolders.SelectedPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments)
                dlgTinFolders.Description = strDialog21 & "Bitte Familien Verzeichnis auswählen"

                If dlgTinFolders.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' The chosen path is written to the global INI and used at once for the rest
                    ' of start-up.
                    mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) = dlgTinFolders.SelectedPath
                    strBrowserFamilyPath = dlgTinFolders.SelectedPath
                Else
                    System.Windows.Forms.MessageBox.Show(strDialog2)
                    ' Leaving the dialog without a choice clears the stored family folder before
                    ' cancelling, so the next start falls back to the registry folder.
                    mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) = ""
                    Return Autodesk.Revit.UI.Result.Cancelled
                End If
            Else
                ' Pressing Cancel in the message box ends start-up and leaves the stored family
                ' folder as it was.
                Return Autodesk.Revit.UI.Result.Cancelled
            End If

        End If

        ' Each tab has a display-name key and an On flag in the TabConfig section of the local
        ' INI. A key is written only when it reads as "", so values the user has changed survive
        ' every start. Missing names default to the tab's own short name, for example ArName
        ' defaults to "Ar".
        Try
            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "AlleName") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "AlleName", "Alle")
            End If
            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "AlleOn") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "AlleOn", True)
            End If

            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ArName") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "ArName", "Ar")
            End If
            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ArOn") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "ArOn", True)
            End If

            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "HzName") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "HzName", "Hz")
            End If
            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "HzOn") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "HzOn", True)
            End If

            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "LuName") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "LuName", "Lu")
            End If
            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "LuOn") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "LuOn", True)
            End If

            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "SaName") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "SaName", "Sa")
            End If
            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "SaOn") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "SaOn", True)
            End If

            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ElName") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "ElName", "El")
            End If
            If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ElOn") = "" Then
                mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "ElOn", True)
            End If

        Catch ex As Exception
            ' A failure here is reported but does not stop start-up. Any keys not yet written stay
            ' missing until the next start tries again.
            MsgBox(ex.Message)
        End Try

        ' Fills ten numbered flags per tab, with keys such as Ar3 or El7, again only where they
        ' are missing. Alle is True for every index. Indices 0 and 9 turn on every tab. Indices 1
        ' to 5 add Ar, Hz, Lu, Sa and El respectively. Indices 6 and 7 turn on only Alle. Index 8
        ' adds Hz and Sa.
        Try
            For intNummer As Integer = 0 To 9
                Select Case intNummer

                    ' Index 0: every tab True.
                    Case 0
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & intNummer, True)
                        End If

                    ' Index 1: Alle and Ar only.
                    Case 1
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & intNummer, False)
                        End If
                    ' Index 2: Alle and Hz only.
                    Case 2
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & intNummer, False)
                        End If
                    ' Index 3: Alle and Lu only.
                    Case 3
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & intNummer, False)
                        End If
                    ' Index 4: Alle and Sa only.
                    Case 4
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & intNummer, False)
                        End If
                    ' Index 5: Alle and El only.
                    Case 5
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & intNummer, True)
                        End If
                    ' Index 6: Alle only.
                    Case 6
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & intNummer, False)
                        End If
                    ' Index 7: Alle only, the same as index 6.
                    Case 7
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & intNummer, False)
                        End If
                    ' Index 8: Alle, Hz and Sa.
                    Case 8
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer, False)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & intNummer, False)
                        End If
                    ' Index 9: every tab True, the same as index 0.
                    Case 9
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Alle" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Ar" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Hz" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Lu" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "Sa" & intNummer, True)
                        End If
                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El" & intNummer) = "" Then
                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "TabConfig", "El" & intNummer, True)
                        End If
                End Select
            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' Called before the steps that branch on strSprache, which are the family-zip copy below
        ' and the two document handlers.
        subSpracheBestimmen()

        Try
            ' Both SharePoint client assemblies must sit in the folder of this add-in's DLL. If
            ' either is missing, start-up is cancelled with code 5001 or 5002 before any licence
            ' work starts.
            If Not File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "Microsoft.SharePoint.Client.dll") Then
                MsgBox("Error #5001 Missing .dll")
                Return Autodesk.Revit.UI.Result.Cancelled
            End If

            If Not File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "Microsoft.SharePoint.Client.Runtime.dll") Then
                MsgBox("Error #5002 Missing .dll")
                Return Autodesk.Revit.UI.Result.Cancelled
            End If

            ' Licence chain: if login succeeds and the query finds no licence for this Revit
            ' version name and build, the add-in tries to register one. A failed login or a failed
            ' registration is ignored, and exceptions only raise a message box. In each of these
            ' cases start-up continues.
            Dim mytinSharePoint As New clsTinSharePoint
            If mytinSharePoint.funSharePointAnmelden Then
                If Not mytinSharePoint.funLizenzAbfragen(application.ControlledApplication.VersionName, application.ControlledApplication.VersionBuild) Then
                    If Not mytinSharePoint.funLizenzEintragen(application.ControlledApplication.VersionName, application.ControlledApplication.VersionBuild) Then
                        'keine Grundlizenz hat
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' Live update runs unless the local INI has online set to "0". An empty or missing value
        ' counts as on. Mode "2" limits how often the version dialog appears.
        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "LiveUpdate", "online") <> "0" Then

            ' myDocXML is reused further down for the downloaded status file, which replaces the
            ' settings document once it is loaded.
            Dim myDocXML As New XmlDocument
            Dim myNode As XmlNode
            Dim myNodeList As XmlNodeList
            Dim strKundennummer As String = ""
            Dim strBenutzerID As String = ""

            ' Reads the settings XML from the DLL folder. For each Server element, the first child
            ' gives the first part of the address and the second child gives the user id. A later
            ' non-empty value overwrites an earlier one, so the last filled Server wins. A Server
            ' with fewer than two children throws, and the empty Catch keeps whatever had been
            ' read before.
            If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "veldaRelSettings.xml") Then
                Try
                    Dim strFileName As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "veldaRelSettings.xml"
                    myDocXML.Load(strFileName)
                    myNode = myDocXML.DocumentElement

                    myNodeList = myNode.SelectNodes("Server")

                    For i As Integer = 0 To myNodeList.Count - 1
                        If myNodeList(i).ChildNodes(0).InnerText <> "" Then
                            strKundennummer = myNodeList(i).ChildNodes(0).InnerText
                        End If

                        If myNodeList(i).ChildNodes(1).InnerText <> "" Then
                            strBenutzerID = myNodeList(i).ChildNodes(1).InnerText
                        End If

                    Next
                Catch
                End Try
            End If
            ' Both values are needed. If either is empty, the whole version check is skipped.
            If strKundennummer = "" Or strBenutzerID = "" Then

            Else
                Try
                    strKundennummer = "http://" & strKundennummer & strBenutzerID

                    Dim mytinWebFileDownload = New clsTinCommands
                    ' The download is saved under Temp\PRB with the user id as its file name.
                    ' OnShutdown deletes the files in that folder, so the download lasts for one
                    ' session.
                    If mytinWebFileDownload.funWebFileDownload(strKundennummer, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & strBenutzerID) Then
                        If File.Exists(My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & strBenutzerID) Then
                            myDocXML.Load(My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & strBenutzerID)
                            myNode = myDocXML.DocumentElement

                            ' The remote version comes from the first child of each Status
                            ' element, with the last non-empty value winning. It is stored in the
                            ' shared field strURLStatus.
                            myNodeList = myNode.SelectNodes("Status")

                            For i = 0 To myNodeList.Count - 1
                                If myNodeList(i).ChildNodes(0).InnerText <> "" Then
                                    strURLStatus = myNodeList(i).ChildNodes(0).InnerText
                                End If
                            Next

                            If strURLStatus = "" Then

                            Else
                                ' Versions are compared as numbers with CDbl, not segment by
                                ' segment. For example, local "3.9" against remote "3.10" gives
                                ' 3.9 < 3.1, which is false, so no dialog opens. CDbl parses with
                                ' the current culture, so the decimal separator follows the
                                ' machine's settings.
                                If CDbl(strVersionsNummer) < CDbl(strURLStatus) Then
                                    ' In mode "2" the dialog appears once per remote version. The
                                    ' shown version is stored as LiveUpdate/Version, and an equal
                                    ' stored value suppresses the dialog. In any other mode the
                                    ' dialog appears on every start while a newer version exists.
                                    If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "LiveUpdate", "online") = "2" Then
                                        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "LiveUpdate", "Version") = strURLStatus Then
                                        Else
                                            mytinINIGlobal.subIniWertSchreiben(strBrowserLokalINIPath, "LiveUpdate", "Version", strURLStatus)
                                            ' Show returns at once, so the version window stays
                                            ' open while start-up goes on.
                                            subWpf(Sub()
                                            Dim myDialog As New wpfTinVersionInfo()
                                            myDialog.Show()
                                                   End Sub)
                                        End If
                                    Else
                                        subWpf(Sub()
                                        Dim myDialog As New wpfTinVersionInfo()
                                        myDialog.Show()
                                               End Sub)
                                    End If
                                End If
                            End If
                        End If

                    End If
                Catch
                End Try
            End If
        End If

        ' Installs a language-specific family update shipped in the DLL folder. The zip for the
        ' current language, for example tinFamilyUpdateFR.zip for "francaise", is copied into the
        ' family folder as tinFamilyUpdate.zip and then removed from the DLL folder, so it is
        ' installed once. Zips for the other languages stay where they are.
        If Directory.Exists(strBrowserFamilyPath) Then

            If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateDE.zip") Then

                If strSprache = "deutsch" Then
                    Try
                        ' The copy overwrites any older tinFamilyUpdate.zip. The copy and the
                        ' delete share one Try, so a failed copy leaves the source zip in place
                        ' for the next start.
                        File.Copy(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateDE.zip", strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.zip", True)
                        File.Delete(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateDE.zip")

                    Catch ex As Exception
                        MsgBox(ex.Message)

                    End Try
                End If

            End If

            If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateFR.zip") Then

                If strSprache = "francaise" Then
                    Try
                        File.Copy(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateFR.zip", strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.zip", True)
                        File.Delete(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateFR.zip")

                    Catch ex As Exception
                        MsgBox(ex.Message)

                    End Try
                End If

            End If

            If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateIT.zip") Then

                If strSprache = "italiano" Then
                    Try
                        File.Copy(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateIT.zip", strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.zip", True)
                        File.Delete(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateIT.zip")

                    Catch ex As Exception
                        MsgBox(ex.Message)

                    End Try
                End If

            End If

            If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateEN.zip") Then

                If strSprache = "english" Then
                    Try
                        File.Copy(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateEN.zip", strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.zip", True)
                        File.Delete(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "tinFamilyUpdateEN.zip")

                    Catch ex As Exception
                        MsgBox(ex.Message)

                    End Try
                End If

            End If

            ' Any tinFamilyUpdate.zip in the family folder is unpacked, whether it was placed by
            ' the steps above or left over from an earlier start.
            If File.Exists(strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.zip") Then

                ' Chr(34) is a double quote and Chr(32) a space. With family folder F and
                ' separator S, the arguments read: x -o"FS" "FStinFamilyUpdate.zip" -y, so the
                ' output folder is the family folder itself.
                Dim strParameter As String = " x -o" & Chr(34) & strBrowserFamilyPath & strTrennzeichen & Chr(34) & Chr(32) & Chr(34) & strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.zip" & Chr(34) & " -y"

                Try
                    ' Runs 7za.exe from the add-in folder. WaitForExit blocks start-up until
                    ' extraction ends, so the unpacked files are in place before any later step
                    ' runs.
                    Dim Prozess = Process.Start(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "7za.exe", strParameter)
                    Prozess.WaitForExit()

                    Try
                        ' The zip is deleted only after the archiver has finished, which stops it
                        ' from being unpacked again on the next start. If Process.Start throws,
                        ' the outer Catch skips this delete, and the next start tries again.
                        File.Delete(strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.zip")

                    Catch ex As Exception
                        MsgBox(ex.Message)

                    End Try

                Catch ex As Exception
                    MsgBox(ex.Message)

                End Try

            End If

        End If

        ' Family update check, using the same on/off rule as the version check. The Counter in the
        ' family folder's tinFamilyUpdate.xml is compared with the Counter in a downloaded copy of
        ' that file.
        If mytinINIGlobal.funIniWertLesen(strBrowserLokalINIPath, "LiveUpdate", "online") <> "0" Then

            ' Counters are read with section Status and key Counter and trimmed before being
            ' compared.
            Dim mytinXML As New TinINI.clsXML
            Dim strFamilyUpdateUrl = "www.vendor.example/LiveUpdateRevit/FamilyUpdate" & strProjectBoxVersionNummer & "/"
            Dim strFamilyUpdateXml = "tinFamilyUpdate.xml"

            ' Both counters start at "0". If the download fails, the comparison becomes 0 < 0,
            ' which is false, and no dialog opens.
            strFamilyVersionsNummer = "0"
            strURLStatusFamily = "0"

            If IO.File.Exists(strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.xml") Then
                strFamilyVersionsNummer = mytinXML.funXMLWertLesen(strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.xml", "Status", "Counter").Trim()

            Else
                ' With no local file, the counter "0" is written. Any positive remote counter then
                ' counts as newer.
                mytinXML.funXMLWertSchreiben(strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.xml", "Status", "Counter", strFamilyVersionsNummer)

            End If

            Try
                Dim mytinWebFileDownload = New clsTinCommands
                strFamilyUpdateUrl = "http://" & strFamilyUpdateUrl
                If mytinWebFileDownload.funWebFileDownload(strFamilyUpdateUrl & strFamilyUpdateXml, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & strFamilyUpdateXml) Then
                    If IO.File.Exists(My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & strFamilyUpdateXml) Then
                        strURLStatusFamily = mytinXML.funXMLWertLesen(My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & strFamilyUpdateXml, "Status", "Counter").Trim()

                    End If

                End If

            Catch ex As Exception
                MsgBox(ex.Message)

            End Try

            ' For example, local counter "4" and remote counter "5" open the family update dialog;
            ' equal counters do not.
            If CDbl(strFamilyVersionsNummer) < CDbl(strURLStatusFamily) Then
                subWpf(Sub()
                Dim myDialogFamilyUpdate As New wpfTinFamilyUpdateInfo()
                myDialogFamilyUpdate.Show()
                       End Sub)

            End If

        End If

        ' Shortcut setup runs only if KeyboardShortcuts.xml ships in the DLL folder. It is copied
        ' into Revit's per-version settings folder under ApplicationData only when no file exists
        ' there, so an existing shortcut file is not replaced. A successful copy sets
        ' bolFileShortcuts.
        If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "KeyboardShortcuts.xml") Then
            Dim strKeyboardPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & strTrennzeichen & "Autodesk\Revit\Autodesk Revit 20" & strProjectBoxVersionNummer & strTrennzeichen & "KeyboardShortcuts.xml"

            If Not File.Exists(strKeyboardPath) Then
                Try
                    File.Copy(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & strTrennzeichen & "KeyboardShortcuts.xml", strKeyboardPath, True)
                    bolFileShortcuts = True

                Catch ex As Exception
                    MsgBox(ex.Message)

                End Try
            End If

            ' The three placement commands get the two-key shortcuts PW, PV and PU. These match
            ' the keys that subPaceOnWorkPlane, subbolPaceOnVerticalFace and subPlaceOnFace type
            ' when bolFileShortcuts is set. Any match sets the flag. If none match and no copy
            ' happened, the flag stays as it was and the keystroke methods use the Alt route.
            Try
                Dim myDocXML As New XmlDocument
                Dim myNode As XmlNode
                Dim myNodeList As XmlNodeList

                myDocXML.Load(strKeyboardPath)
                myNode = myDocXML.DocumentElement

                myNodeList = myNode.SelectNodes("ShortcutItem")

                For i = 0 To myNodeList.Count - 1
                    ' Attributes are found by position: index 1 must hold the command id and index
                    ' 2 the Shortcuts attribute. If index 2 is some other attribute, an empty
                    ' Shortcuts attribute is inserted after index 1 so that it becomes index 2. A
                    ' node with two or fewer attributes throws, and the empty Catch ends the loop
                    ' for the remaining nodes.
                    If myNodeList(i).Attributes(1).Value = "Dialog_Essentials_GenhostCreate:Control_Essentials_PlaceByWorkplane" Then
                        If myNodeList(i).Attributes(2).Name <> "Shortcuts" Then
                            myNodeList(i).Attributes.InsertAfter(myDocXML.CreateAttribute("Shortcuts"), myNodeList(i).Attributes(1))
                            ' The file is saved after the insert and again after the value is set,
                            ' so each change is already on disk if a later node throws.
                            myDocXML.Save(strKeyboardPath)
                        End If
                        myNodeList(i).Attributes(2).Value = "PW"
                        myDocXML.Save(strKeyboardPath)

                        bolFileShortcuts = True
                    End If

                    If myNodeList(i).Attributes(1).Value = "Dialog_Essentials_GenhostCreate:Control_Essentials_PlaceByInsert" Then
                        If myNodeList(i).Attributes(2).Name <> "Shortcuts" Then
                            myNodeList(i).Attributes.InsertAfter(myDocXML.CreateAttribute("Shortcuts"), myNodeList(i).Attributes(1))
                            myDocXML.Save(strKeyboardPath)
                        End If
                        myNodeList(i).Attributes(2).Value = "PV"
                        myDocXML.Save(strKeyboardPath)

                        bolFileShortcuts = True
                    End If

                    If myNodeList(i).Attributes(1).Value = "Dialog_Essentials_GenhostCreate:Control_Essentials_PlaceByXface" Then
                        If myNodeList(i).Attributes(2).Name <> "Shortcuts" Then
                            myNodeList(i).Attributes.InsertAfter(myDocXML.CreateAttribute("Shortcuts"), myNodeList(i).Attributes(1))
                            myDocXML.Save(strKeyboardPath)
                        End If
                        myNodeList(i).Attributes(2).Value = "PU"
                        myDocXML.Save(strKeyboardPath)

                        bolFileShortcuts = True
                    End If

                Next

            Catch

            End Try
        End If

        Try
            rap_UiCotrolledApplication = application
            ' CreateRibbonPanel needs the named tab to exist already; otherwise Revit throws. The
            ' outer Catch then shows the message, which skips the button, the pane, the licence
            ' gate and the ViewActivated hook, but start-up still goes on to the document events.
            Dim myRibbonPannel As Autodesk.Revit.UI.RibbonPanel = rap_UiCotrolledApplication.CreateRibbonPanel("RALDERIO", strProgrammName)

            ' Path of this DLL. Revit loads the button's command class from it.
            Dim strAssemblyName As String = Assembly.GetExecutingAssembly().Location
            ' When the button is pressed, Revit creates the command class named by the fourth
            ' argument from this assembly. That string must match the full name of a command class
            ' in this DLL.
            Dim mybuttonInstall As New PushButtonData("cmdStartPelleZa", strProgrammName, strAssemblyName, "jalvoLor.PelleZaStart")
            ' The images are resources of this assembly. If loading fails, the button is simply
            ' left without images.
            subWpf(Sub()
            Dim imgImage As ImageSource = New BitmapImage(New System.Uri("/JalvoLor;component/Images/64-ProjecBrowser.png", UriKind.RelativeOrAbsolute))
            Dim img16x16Image As ImageSource = New BitmapImage(New System.Uri("/JalvoLor;component/Images/16-ProjecBrowser.png", UriKind.RelativeOrAbsolute))
            mybuttonInstall.LargeImage = imgImage
            mybuttonInstall.Image = img16x16Image
                   End Sub)
            mybuttonInstall.ToolTip = "Start " & strProgrammName
            ' F1 help on the button opens the fixed web address given here.
            mybuttonInstall.SetContextualHelp(New ContextualHelp(ContextualHelpType.Url, "http://www.vendor.example/"))
            Dim myRibbonItem As Autodesk.Revit.UI.RibbonItem = myRibbonPannel.AddItem(mybuttonInstall)

            ' mywpfJalvoLor is created once here and passed to RegisterDockablePane as the pane
            ' provider. Revit allows dockable panes to be registered only during start-up, which
            ' is why this happens here. Revit identifies the pane only by the Guid held in
            ' rdo_dpid, so a different Guid would make it a different pane.
            subWpf(Sub()
            mywpfJalvoLor = New wpfJalvoLor()

            'Register dockable panel
            Dim paneProvider As New DockablePaneProviderData
            paneProvider.FrameworkElement = mywpfJalvoLor
            paneProvider.InitialState = New DockablePaneState()
            paneProvider.InitialState.DockPosition = DockPosition.Tabbed
            paneProvider.InitialState.TabBehind = DockablePanes.BuiltInDockablePanes.ProjectBrowser
            rdo_dpid = New DockablePaneId(New Guid("{D7C963CE-B7CA-426A-8D51-6E8254D21257}"))
            application.RegisterDockablePane(rdo_dpid, strProgrammName, mywpfJalvoLor)
                   End Sub)

            Try
                ' Licence gate. InstallationStart from VelvaTro.ini selects the check. A value of
                ' 0 uses DalroMex.Manager.Instance.IsValidLicense(False); any other number uses
                ' DalroMex.Data.checkFreischaltcode. A failed check hides gridMaster and cancels
                ' start-up before ViewActivated and the document events are hooked. A value that
                ' does not convert to Int32, or any exception in the checks, shows Error #5013 and
                ' ends the same way.
                Dim mytinVelvaTro As New DalroMex.IniFile("VelvaTro.ini")
                Dim reading = mytinVelvaTro.IniReadValue("RaldeRio", "InstallationStart")
                Dim reading_integer = Convert.ToInt32(reading)
                If reading_integer = 0 Then
                    Dim hasFullLicense = DalroMex.Manager.Instance.IsValidLicense(False)
                    If Not hasFullLicense Then
                        ' Wrapped in subWpf because mywpfJalvoLor is Nothing when the pane step
                        ' failed. The resulting error then becomes a message box, and the Return
                        ' Cancelled that follows is still reached.
                        subWpf(Sub() mywpfJalvoLor.gridMaster.Visibility = Windows.Visibility.Hidden)

                        Return Autodesk.Revit.UI.Result.Cancelled
                    Else
                        Try


                        Catch
                        End Try
                    End If
                Else
                    Dim hasFullLicense = DalroMex.Data.checkFreischaltcode
                    If Not hasFullLicense Then
                        subWpf(Sub() mywpfJalvoLor.gridMaster.Visibility = Windows.Visibility.Hidden)
                        Return Autodesk.Revit.UI.Result.Cancelled
                    End If
                End If
            Catch
                MsgBox("Error #5013 " & "Lizenz")
                subWpf(Sub() mywpfJalvoLor.gridMaster.Visibility = Windows.Visibility.Hidden)
                Return Autodesk.Revit.UI.Result.Cancelled

            End Try

            ' ViewActivated keeps rap_Document current. Both document handlers do nothing until
            ' rap_Document has been set.
            AddHandler application.ViewActivated, AddressOf Application_ViewActivated

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

        ' Added even when the ribbon block above showed an error, because that Catch does not
        ' return. Only a failure to add these handlers cancels start-up at this stage.
        Try
            AddHandler application.ControlledApplication.DocumentChanged, AddressOf application_DocumentChanged

            AddHandler application.ControlledApplication.DocumentOpened, AddressOf application_DocumentOpened

            AddHandler application.ControlledApplication.DocumentCreated, AddressOf application_DocumentCreated

        Catch ex As Exception
            MsgBox(ex.Message)
            Return Autodesk.Revit.UI.Result.Cancelled

        End Try

        Return Autodesk.Revit.UI.Result.Succeeded

    End Function

    '*******************************************************************************************
    '*******************************************************************************************
    '*******************************************************************************************
    Friend Sub application_DocumentOpened(sender As Object, e As DocumentOpenedEventArgs)
        ' This gate is shared by both document handlers. bolDocDefinition makes them ignore the
        ' event entirely. bolDocTempLoad works as a one-shot request: it is cleared before any
        ' template is opened, so a DocumentOpened raised by those opens finds it False and
        ' returns.
        If bolDocDefinition Then
            Exit Sub
        End If
        Dim mytinINIGlobal As New TinINI.clsINI
        Dim blExist As Boolean = False

        If bolDocTempLoad Then
            bolDocTempLoad = False

            ' rap_Document is needed for two things: its Application opens the templates, and it
            ' is the current document merged into the name lists. Without it the request is spent
            ' and nothing is loaded.
            If rap_Document IsNot Nothing Then

                Try
                    ' Chooses the definition template by language. For "deutsch", a
                    ' _Definition_CH.prb in the family folder is preferred over
                    ' _Definition_DE.prb. A matching .rte next to the chosen .prb is copied over
                    ' it and deleted, so a newly delivered .rte replaces the stored .prb once. Any
                    ' other language value leaves strDocDefinitionPath as it was before.
                    Select Case strSprache
                        Case "deutsch"
                            strDocDefinitionPath = mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_CH.prb"

                            If IO.File.Exists(strDocDefinitionPath) Then
                                If File.Exists(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_CH.rte") Then
                                    Try
                                        File.Copy(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_CH.rte", strDocDefinitionPath, True)
                                        File.Delete(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_CH.rte")

                                    Catch ex As Exception
                                        MsgBox(ex.Message)

                                    End Try
                                End If

                            Else
                                strDocDefinitionPath = mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_DE.prb"

                                If IO.File.Exists(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_DE.rte") Then
                                    Try
                                        File.Copy(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_DE.rte", strDocDefinitionPath, True)
                                        File.Delete(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_DE.rte")

                                    Catch ex As Exception
                                        MsgBox(ex.Message)

                                    End Try
                                End If

                            End If

                        Case "francaise"
                            strDocDefinitionPath = mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_FR.prb"

                            If IO.File.Exists(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_FR.rte") Then
                                Try
                                    File.Copy(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_FR.rte", strDocDefinitionPath, True)
                                    File.Delete(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_FR.rte")

                                Catch ex As Exception
                                    MsgBox(ex.Message)

                                End Try
                            End If

                        Case "italiano"
                            strDocDefinitionPath = mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_IT.prb"

                            If IO.File.Exists(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_IT.rte") Then
                                Try
                                    File.Copy(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_IT.rte", strDocDefinitionPath, True)
                                    File.Delete(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_IT.rte")

                                Catch ex As Exception
                                    MsgBox(ex.Message)

                                End Try
                            End If

                        Case "english"
                            strDocDefinitionPath = mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_EN.prb"

                            If IO.File.Exists(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_EN.rte") Then
                                Try
                                    File.Copy(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_EN.rte", strDocDefinitionPath, True)
                                    File.Delete(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_EN.rte")

                                Catch ex As Exception
                                    MsgBox(ex.Message)

                                End Try
                            End If

                    End Select

                    ' The .prb is opened from a copy in Temp\PRB with an .rte extension; for
                    ' example, 2023_Definition_DE.prb becomes Temp\PRB\2023_Definition_DE.rte. If
                    ' that copy fails, for example because the target is locked, the name
                    ' 2023_Definition_DE1.rte is tried. If that also fails, blExist is set and no
                    ' definition document is opened.
                    If IO.File.Exists(strDocDefinitionPath) Then
                        Try
                            File.Copy(strDocDefinitionPath, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strDocDefinitionPath) & ".rte", True)
                            strDocDefinitionPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strDocDefinitionPath) & ".rte"

                        Catch

                            Try
                                File.Copy(strDocDefinitionPath, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strDocDefinitionPath) & "1.rte", True)
                                strDocDefinitionPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strDocDefinitionPath) & "1.rte"

                            Catch
                                blExist = True

                            End Try
                        End Try

                        If blExist = False Then
                            ' When the local INI's company-template flag is "1", the definition
                            ' template is not opened. The company template below is loaded in
                            ' either case.
                            If mytinINIGlobal.Browser_Vorgaben_Template_Firma(strBrowserLokalINIPath) <> "1" Then
                                DocDefinition = rap_Document.Application.OpenDocumentFile(strDocDefinitionPath)

                            End If

                        End If

                    End If

                    ' The company template path comes from the local INI; the file is copied into
                    ' Temp\PRB under its own name and opened from there. blExist is reset first
                    ' because the definition step may have set it.
                    strFirmaTemplatePath = mytinINIGlobal.Browser_ProgrammPath_Template_Firma(strBrowserLokalINIPath)

                    If IO.File.Exists(strFirmaTemplatePath) Then
                        blExist = False

                        Try
                            File.Copy(strFirmaTemplatePath, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileName(strFirmaTemplatePath), True)
                            strFirmaTemplatePath = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileName(strFirmaTemplatePath)

                        Catch

                            Try
                                File.Copy(strFirmaTemplatePath, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileName(strFirmaTemplatePath), True)
                                strFirmaTemplatePath = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileName(strFirmaTemplatePath)

                            Catch
                                blExist = True

                            End Try

                        End Try

                        If blExist = False Then
                            DocFirmaTemplate = rap_Document.Application.OpenDocumentFile(strFirmaTemplatePath)

                        End If

                    End If

                    ' Name lists: piping and mechanical system types and wall types are appended
                    ' from both templates and sorted, so a name found in both templates appears
                    ' twice. Each add goes onto whatever the shared list already holds; nothing in
                    ' this handler empties the lists first. Every collector has its own Try, so a
                    ' failure in one template still lets the others fill.
                    If DocDefinition IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocDefinition)
                            myCollector.OfClass(GetType(PipingSystemType))

                            For Each myPipingSystem As PipingSystemType In myCollector
                                listTemplateSystemPlumbing.Add(myPipingSystem.Name)

                            Next

                        Catch
                        End Try
                    End If

                    If DocFirmaTemplate IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocFirmaTemplate)
                            myCollector.OfClass(GetType(PipingSystemType))

                            For Each myPipingSystem As PipingSystemType In myCollector
                                listTemplateSystemPlumbing.Add(myPipingSystem.Name)

                            Next

                        Catch
                        End Try
                    End If

                    Try
                        listTemplateSystemPlumbing.Sort()

                    Catch

                    End Try

                    If DocDefinition IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocDefinition)
                            myCollector.OfClass(GetType(MechanicalSystemType))

                            For Each myMechanicalSystemType As MechanicalSystemType In myCollector
                                listTemplateSystemMechanical.Add(myMechanicalSystemType.Name)

                            Next

                            listTemplateSystemMechanical.Sort()

                        Catch

                        End Try
                    End If

                    If DocFirmaTemplate IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocFirmaTemplate)
                            myCollector.OfClass(GetType(MechanicalSystemType))

                            For Each myMechanicalSystemType As MechanicalSystemType In myCollector
                                listTemplateSystemMechanical.Add(myMechanicalSystemType.Name)

                            Next

                        Catch

                        End Try
                    End If

                    Try
                        listTemplateSystemMechanical.Sort()

                    Catch
                    End Try

                    If DocDefinition IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocDefinition)
                            myCollector.OfClass(GetType(WallType))

                            For Each myWallType As WallType In myCollector
                                listTemplateWall.Add(myWallType.Name)

                            Next

                            listTemplateWall.Sort()

                        Catch
                        End Try
                    End If

                    If DocFirmaTemplate IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocFirmaTemplate)
                            myCollector.OfClass(GetType(WallType))

                            For Each myWallType As WallType In myCollector
                                listTemplateWall.Add(myWallType.Name)

                            Next

                        Catch
                        End Try
                    End If

                    Try
                        listTemplateWall.Sort()

                    Catch
                    End Try

                    ' Wall types of the current document are added only when their name is not
                    ' already listed, found by a linear scan of the list for each type. Duplicates
                    ' that came from the templates stay.
                    Try
                        Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(rap_Document)
                        myCollector.OfClass(GetType(WallType))

                        For Each myWallType As WallType In myCollector
                            Dim bolListe As Boolean = False

                            For Each templateName In listTemplateWall
                                If templateName = myWallType.Name Then
                                    bolListe = True
                                    Exit For
                                End If
                            Next

                            If bolListe = False Then
                                listTemplateWall.Add(myWallType.Name)
                            End If
                        Next

                        listTemplateWall.Sort()

                    Catch
                    End Try

                    ' Schedule names from both templates go into listTemplate. These loops have no
                    ' Try of their own, so an exception here jumps to the outer Catch and skips
                    ' the merge with the current document below.
                    If DocDefinition IsNot Nothing Then
                        Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocDefinition)
                        myCollector.OfClass(GetType(ViewSchedule))

                        For Each myView As ViewSchedule In myCollector
                            listTemplate.Add(myView.Name)

                        Next

                    End If

                    If DocFirmaTemplate IsNot Nothing Then
                        Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocFirmaTemplate)
                        myCollector.OfClass(GetType(ViewSchedule))

                        For Each myView As ViewSchedule In myCollector
                            listTemplate.Add(myView.Name)

                        Next

                    End If

                    ' The same name merge as for walls: schedules of the current document are
                    ' added only when the name is new, and the list is then sorted.
                    Try
                        Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(rap_Document)
                        myCollector.OfClass(GetType(ViewSchedule))

                        For Each myView As ViewSchedule In myCollector
                            Dim bolListe As Boolean = False

                            For Each templateName In listTemplate
                                If templateName = myView.Name Then
                                    bolListe = True
                                    Exit For
                                End If
                            Next

                            If bolListe = False Then
                                listTemplate.Add(myView.Name)
                            End If
                        Next

                        listTemplate.Sort()

                    Catch
                    End Try

                Catch ex As Exception
                    MsgBox(ex.Message)

                End Try

                ' Runs after the outer Try even when it showed an error, so the pane is refreshed
                ' with whatever the lists hold. The order is subReadFromTemplate, then
                ' subSystemTooltipErstellen with the three type lists (listTemplate is not
                ' passed), then subFamilienEinlesen, then subTabOn on a new clsTinCommands.
                mywpfJalvoLor.subReadFromTemplate()

                mywpfJalvoLor.subSystemTooltipErstellen(listTemplateSystemPlumbing, listTemplateSystemMechanical, listTemplateWall)

                mywpfJalvoLor.subFamilienEinlesen()

                Try
                    ' subTabOn has its own Try, so its failure is reported without undoing the
                    ' pane refresh above.
                    Dim myTabOn = New clsTinCommands
                    myTabOn.subTabOn()

                Catch ex As Exception
                    MsgBox(ex.Message)

                End Try

            End If

        End If

    End Sub

    '*******************************************************************************************
    '*******************************************************************************************
    '*******************************************************************************************
    Friend Sub application_DocumentCreated(sender As Object, e As DocumentCreatedEventArgs)
        ' Performs the same steps as the DocumentOpened handler, for a newly created document and
        ' behind the same two flags. The two bodies match line for line, so a change to one must
        ' also be made in the other.
        If bolDocDefinition Then
            Exit Sub
        End If
        Dim mytinINIGlobal As New TinINI.clsINI
        Dim blExist As Boolean = False

        If bolDocTempLoad Then
            ' Cleared before any template is opened, so events raised by those opens find no
            ' pending request.
            bolDocTempLoad = False

            If rap_Document IsNot Nothing Then

                Try
                    ' Language choice and .rte replacement as for an opened document:
                    ' _Definition_CH.prb first for "deutsch", then _Definition_DE.prb, and FR, IT
                    ' or EN for the other languages.
                    Select Case strSprache
                        Case "deutsch"
                            strDocDefinitionPath = mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_CH.prb"

                            If IO.File.Exists(strDocDefinitionPath) Then
                                If File.Exists(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_CH.rte") Then
                                    Try
                                        File.Copy(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_CH.rte", strDocDefinitionPath, True)
                                        File.Delete(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_CH.rte")

                                    Catch ex As Exception
                                        MsgBox(ex.Message)

                                    End Try
                                End If

                            Else
                                strDocDefinitionPath = mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_DE.prb"

                                If IO.File.Exists(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_DE.rte") Then
                                    Try
                                        File.Copy(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_DE.rte", strDocDefinitionPath, True)
                                        File.Delete(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_DE.rte")

                                    Catch ex As Exception
                                        MsgBox(ex.Message)

                                    End Try
                                End If

                            End If

                        Case "francaise"
                            strDocDefinitionPath = mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_FR.prb"

                            If IO.File.Exists(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_FR.rte") Then
                                Try
                                    File.Copy(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_FR.rte", strDocDefinitionPath, True)
                                    File.Delete(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_FR.rte")

                                Catch ex As Exception
                                    MsgBox(ex.Message)

                                End Try
                            End If

                        Case "italiano"
                            strDocDefinitionPath = mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_IT.prb"

                            If IO.File.Exists(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_IT.rte") Then
                                Try
                                    File.Copy(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_IT.rte", strDocDefinitionPath, True)
                                    File.Delete(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_IT.rte")

                                Catch ex As Exception
                                    MsgBox(ex.Message)

                                End Try
                            End If

                        Case "english"
                            strDocDefinitionPath = mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_EN.prb"

                            If IO.File.Exists(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_EN.rte") Then
                                Try
                                    File.Copy(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_EN.rte", strDocDefinitionPath, True)
                                    File.Delete(mytinINIGlobal.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & "20" & strProjectBoxVersionNummer & "_Definition_EN.rte")

                                Catch ex As Exception
                                    MsgBox(ex.Message)

                                End Try
                            End If

                    End Select

                    ' Copies the definition into Temp\PRB with the .rte name, falls back to the
                    ' 1.rte name, and skips opening when both copies fail.
                    If IO.File.Exists(strDocDefinitionPath) Then
                        Try
                            File.Copy(strDocDefinitionPath, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strDocDefinitionPath) & ".rte", True)
                            strDocDefinitionPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strDocDefinitionPath) & ".rte"

                        Catch

                            Try
                                File.Copy(strDocDefinitionPath, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strDocDefinitionPath) & "1.rte", True)
                                strDocDefinitionPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileNameWithoutExtension(strDocDefinitionPath) & "1.rte"

                            Catch
                                blExist = True

                            End Try
                        End Try

                        If blExist = False Then
                            If mytinINIGlobal.Browser_Vorgaben_Template_Firma(strBrowserLokalINIPath) <> "1" Then
                                DocDefinition = rap_Document.Application.OpenDocumentFile(strDocDefinitionPath)

                            End If

                        End If

                    End If

                    ' The company template is loaded the same way, after blExist has been reset.
                    strFirmaTemplatePath = mytinINIGlobal.Browser_ProgrammPath_Template_Firma(strBrowserLokalINIPath)

                    If IO.File.Exists(strFirmaTemplatePath) Then
                        blExist = False

                        Try
                            File.Copy(strFirmaTemplatePath, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileName(strFirmaTemplatePath), True)
                            strFirmaTemplatePath = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileName(strFirmaTemplatePath)

                        Catch

                            Try
                                File.Copy(strFirmaTemplatePath, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileName(strFirmaTemplatePath), True)
                                strFirmaTemplatePath = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & System.IO.Path.GetFileName(strFirmaTemplatePath)

                            Catch
                                blExist = True

                            End Try

                        End Try

                        If blExist = False Then
                            DocFirmaTemplate = rap_Document.Application.OpenDocumentFile(strFirmaTemplatePath)

                        End If

                    End If

                    ' The lists are appended to and sorted with the same per-template Try blocks,
                    ' so repeated runs add to what the lists already hold.
                    If DocDefinition IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocDefinition)
                            myCollector.OfClass(GetType(PipingSystemType))

                            For Each myPipingSystem As PipingSystemType In myCollector
                                listTemplateSystemPlumbing.Add(myPipingSystem.Name)

                            Next

                        Catch
                        End Try
                    End If

                    If DocFirmaTemplate IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocFirmaTemplate)
                            myCollector.OfClass(GetType(PipingSystemType))

                            For Each myPipingSystem As PipingSystemType In myCollector
                                listTemplateSystemPlumbing.Add(myPipingSystem.Name)

                            Next

                        Catch
                        End Try
                    End If

                    Try
                        listTemplateSystemPlumbing.Sort()

                    Catch

                    End Try

                    If DocDefinition IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocDefinition)
                            myCollector.OfClass(GetType(MechanicalSystemType))

                            For Each myMechanicalSystemType As MechanicalSystemType In myCollector
                                listTemplateSystemMechanical.Add(myMechanicalSystemType.Name)

                            Next

                            listTemplateSystemMechanical.Sort()

                        Catch

                        End Try
                    End If

                    If DocFirmaTemplate IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocFirmaTemplate)
                            myCollector.OfClass(GetType(MechanicalSystemType))

                            For Each myMechanicalSystemType As MechanicalSystemType In myCollector
                                listTemplateSystemMechanical.Add(myMechanicalSystemType.Name)

                            Next

                        Catch

                        End Try
                    End If

                    Try
                        listTemplateSystemMechanical.Sort()

                    Catch
                    End Try

                    If DocDefinition IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocDefinition)
                            myCollector.OfClass(GetType(WallType))

                            For Each myWallType As WallType In myCollector
                                listTemplateWall.Add(myWallType.Name)

                            Next

                            listTemplateWall.Sort()

                        Catch
                        End Try
                    End If

                    If DocFirmaTemplate IsNot Nothing Then
                        Try
                            Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocFirmaTemplate)
                            myCollector.OfClass(GetType(WallType))

                            For Each myWallType As WallType In myCollector
                                listTemplateWall.Add(myWallType.Name)

                            Next

                        Catch
                        End Try
                    End If

                    Try
                        listTemplateWall.Sort()

                    Catch
                    End Try

                    ' Current-document wall types are merged by name, as for an opened document.
                    Try
                        Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(rap_Document)
                        myCollector.OfClass(GetType(WallType))

                        For Each myWallType As WallType In myCollector
                            Dim bolListe As Boolean = False

                            For Each templateName In listTemplateWall
                                If templateName = myWallType.Name Then
                                    bolListe = True
                                    Exit For
                                End If
                            Next

                            If bolListe = False Then
                                listTemplateWall.Add(myWallType.Name)
                            End If
                        Next

                        listTemplateWall.Sort()

                    Catch
                    End Try

                    ' Template schedule names are collected without their own Try; an exception
                    ' here skips the merge below.
                    If DocDefinition IsNot Nothing Then
                        Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocDefinition)
                        myCollector.OfClass(GetType(ViewSchedule))

                        For Each myView As ViewSchedule In myCollector
                            listTemplate.Add(myView.Name)

                        Next

                    End If

                    If DocFirmaTemplate IsNot Nothing Then
                        Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(DocFirmaTemplate)
                        myCollector.OfClass(GetType(ViewSchedule))

                        For Each myView As ViewSchedule In myCollector
                            listTemplate.Add(myView.Name)

                        Next

                    End If

                    Try
                        Dim myCollector As New Autodesk.Revit.DB.FilteredElementCollector(rap_Document)
                        myCollector.OfClass(GetType(ViewSchedule))

                        For Each myView As ViewSchedule In myCollector
                            Dim bolListe As Boolean = False

                            For Each templateName In listTemplate
                                If templateName = myView.Name Then
                                    bolListe = True
                                    Exit For
                                End If
                            Next

                            If bolListe = False Then
                                listTemplate.Add(myView.Name)
                            End If
                        Next

                        listTemplate.Sort()

                    Catch
                    End Try

                Catch ex As Exception
                    MsgBox(ex.Message)

                End Try

                ' The pane refresh and subTabOn run in the same order as for an opened document.
                mywpfJalvoLor.subReadFromTemplate()

                mywpfJalvoLor.subSystemTooltipErstellen(listTemplateSystemPlumbing, listTemplateSystemMechanical, listTemplateWall)

                mywpfJalvoLor.subFamilienEinlesen()

                Try
                    Dim myTabOn = New clsTinCommands
                    myTabOn.subTabOn()

                Catch ex As Exception
                    MsgBox(ex.Message)

                End Try

            End If

        End If

    End Sub

    '*******************************************************************************************
    '*******************************************************************************************
    '*******************************************************************************************
    Friend Sub application_DocumentChanged(sender As Object, e As DocumentChangedEventArgs)

        ' Every added element id is appended to _added_element_ids, and nothing in this handler
        ' empties it. Its count therefore reflects all additions since the list was last cleared,
        ' not only this change.
        Try
            _added_element_ids.AddRange(e.GetAddedElementIds())

            ' bolEscape is a one-shot request. Once any added id is on record, two Escape key
            ' presses are posted to Revit's main window and the request is cleared. Because
            ' PostMessage returns at once, Revit handles the keys after this event has finished.
            If bolEscape Then
                If _added_element_ids.Count > 0 Then
                    bolEscape = False

                    ' The main window of the current process, which is Revit, receives the keys;
                    ' Keys.Escape is passed as the virtual-key code in wParam.
                    Dim myWindowsHandle = System.Diagnostics.Process.GetCurrentProcess().MainWindowHandle

                    PostMessage(myWindowsHandle, WM_KEYDOWN, Keys.Escape, 0)
                    PostMessage(myWindowsHandle, WM_KEYDOWN, Keys.Escape, 0)

                End If

            End If

            ' The placement requests act only while no added ids are on record. They are checked
            ' in a fixed order: workplane, vertical face, face. Only the first flag that is set is
            ' served per event, and it is cleared before its thread starts, so each request types
            ' its keys once.
            If _added_element_ids.Count = 0 Then
                If bolPaceOnWorkPlane Then
                    bolPaceOnWorkPlane = False
                    Try
                        ' A separate thread lets this handler return before any key is typed.
                        ' SendWait waits until each key has been processed.
                        Dim myThreadPaceOnWorkPlane As New System.Threading.Thread(AddressOf subPaceOnWorkPlane)
                        myThreadPaceOnWorkPlane.Start()

                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try

                ElseIf bolPaceOnVerticalFace Then
                    bolPaceOnVerticalFace = False
                    Try
                        Dim myThreadPaceOnFace As New System.Threading.Thread(AddressOf subbolPaceOnVerticalFace)
                        myThreadPaceOnFace.Start()

                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try

                ElseIf bolPlaceOnFace Then
                    bolPlaceOnFace = False
                    Try
                        Dim myThreadPaceOnFace As New System.Threading.Thread(AddressOf subPlaceOnFace)
                        myThreadPaceOnFace.Start()

                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub

    '*******************************************************************************************
    '*******************************************************************************************
    '*******************************************************************************************
    Private Sub subPaceOnWorkPlane()
        ' bolFileShortcuts means the shortcut file carries PW, so p and w are typed directly.
        ' Otherwise "%", the SendKeys code for Alt, is sent on its own, followed by m, p and w as
        ' separate keys. Both paths first pause for 100 ms, giving the event handler that started
        ' this thread time to return.
        If bolFileShortcuts Then
            Thread.Sleep(100)
            SendKeys.SendWait("p")
            SendKeys.SendWait("w")

        Else
            Thread.Sleep(100)
            SendKeys.SendWait("%")
            SendKeys.SendWait("m")
            SendKeys.SendWait("p")
            SendKeys.SendWait("w")

        End If

    End Sub

    '*******************************************************************************************
    '*******************************************************************************************
    '*******************************************************************************************
    Private Sub subbolPaceOnVerticalFace()
        ' Same pattern as the workplane method, using the PV shortcut: p and v directly, or Alt,
        ' m, p, v.
        If bolFileShortcuts Then
            Thread.Sleep(100)
            SendKeys.SendWait("p")
            SendKeys.SendWait("v")

        Else
            Thread.Sleep(100)
            SendKeys.SendWait("%")
            SendKeys.SendWait("m")
            SendKeys.SendWait("p")
            SendKeys.SendWait("v")

        End If

    End Sub

    '*******************************************************************************************
    '*******************************************************************************************
    '*******************************************************************************************
    Private Sub subPlaceOnFace()
        ' Same pattern again, using the PU shortcut: p and u directly, or Alt, m, p, u.
        If bolFileShortcuts Then
            Thread.Sleep(100)
            SendKeys.SendWait("p")
            SendKeys.SendWait("u")

        Else
            Thread.Sleep(100)
            SendKeys.SendWait("%")
            SendKeys.SendWait("m")
            SendKeys.SendWait("p")
            SendKeys.SendWait("u")

        End If

    End Sub

    '*******************************************************************************************
    '*******************************************************************************************
    '*******************************************************************************************
    Friend Sub Application_ViewActivated(sender As Object, e As ViewActivatedEventArgs)
        ' ViewActivatedEventArgs derives from RevitAPIPostDocEventArgs, whose Document is the
        ' document of the activated view. It becomes rap_Document for the document handlers. An
        ' exception is swallowed, and the previous document stays in place.
        Try
            Dim myArgs As RevitAPIPostDocEventArgs = e
            rap_Document = myArgs.Document

        Catch

        End Try
    End Sub

    '*******************************************************************************************
    '*******************************************************************************************
    '*******************************************************************************************
    Function OnShutdown(application As Autodesk.Revit.UI.UIControlledApplication) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalApplication.OnShutdown
        ' Empties Temp\PRB, where downloads and template copies are kept. Each file is deleted
        ' separately, so a locked file is skipped without stopping the rest. Subfolders are left
        ' as they are.
        Try
            Dim myTempPath As New System.IO.DirectoryInfo(My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\")

            If myTempPath.Exists Then

                Dim strFile As String

                For Each strFile In System.IO.Directory.GetFiles(myTempPath.FullName)
                    Try
                        System.IO.File.Delete(strFile)

                    Catch
                    End Try
                Next
            End If

        Catch
            ' stop file access exception

        End Try

        Try
            ' DocDefinition, opened by a document handler, is closed here. Any failure is
            ' swallowed, so shutdown still returns Succeeded.
            If DocDefinition IsNot Nothing Then
                DocDefinition.Close()
            End If

        Catch
            ' stop file access exception

        End Try

        Return Autodesk.Revit.UI.Result.Succeeded
    End Function

End Class
