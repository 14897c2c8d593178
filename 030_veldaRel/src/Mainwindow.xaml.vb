' Main window of a small updater: it waits for a configured program to exit, then downloads the
' files listed in a web-hosted XML file and swaps them into the application folder. Settings come
' from a shared XML config read through clsXML, and values pass between methods in shared fields
' such as strAppEXEName and strError. Each long task runs on a fresh BackgroundWorker. DoWork
' records failures in strError, and the RunWorkerCompleted handler reads strError to decide which
' panel to show. A password-gated Settings tab edits the same config keys that the update reads.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Diagnostics.Process
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input


Imports Forms = System.Windows.Forms

Public Class MainWindow
    ''' <summary>
    ''' Holds whichever worker was started last. The load handler and the update button each create
    ''' a new instance with its own handlers, so handlers from an earlier run never fire for a later
    ''' one.
    ''' </summary>
    Public WithEvents bawBackgroundWorker As BackgroundWorker

    ''' <summary>
    ''' Input filter: setting Handled to True rejects the typed text, so only digit-only input
    ''' reaches the box.
    ''' </summary>
    Private Sub IsTextNumeric(ByVal sender As Object, ByVal e As TextCompositionEventArgs)

        e.Handled = IsTextNumeric(e.Text)

    End Sub

    ''' <summary>
    ''' Returns True when the text contains any character outside 0-9. For example, "12" gives False
    ''' and passes, while "1a" gives True and is blocked by the handler above.
    ''' </summary>
    Private Shared Function IsTextNumeric(ByVal str As String) As Boolean

        Dim reg As New Regex("[^0-9]")

        Return reg.IsMatch(str)

    End Function

    ''' <summary>
    ''' Loads the config into the shared fields. If an executable name is set, it shows the wait
    ''' panel until that program has no running processes left.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Dim mclsXML As New clsXML
        InitializeComponent()

        ''=================================================
        ''=================================================
        ''load File Infos

        strAppEXEName = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Settings", "AppEXEName")
        strAppName = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Settings", "AppName")
        strWebAddress = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Server", "Address")
        strWebUpdateDataFile = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Server", "UpdateDataFile")
        strWebCounter = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Status", "Counter")

        ''=================================================
        ''=================================================
        ''start background Worker for Process

        txtLiveUpdateAppName.Text = strAppName
        ' With no executable name, no worker starts and the panels keep their initial visibility.
        If strAppEXEName = "" Then Exit Sub

        bawBackgroundWorker = New BackgroundWorker
        bawBackgroundWorker.WorkerReportsProgress = True
        AddHandler bawBackgroundWorker.DoWork, AddressOf subProcessEnd_DoWork
        AddHandler bawBackgroundWorker.RunWorkerCompleted, AddressOf subProcessEnd_RunWorkerCompleted

        ' The worker is started before the wait panel is shown. subProcessEnd_RunWorkerCompleted
        ' reverses these visibility changes.
        bawBackgroundWorker.RunWorkerAsync()
        Forms.Cursor.Current = Forms.Cursors.WaitCursor

        stkLiveUpdate.Visibility = Windows.Visibility.Collapsed
        stkProcessWai.Visibility = Windows.Visibility.Visible

        TabLiveUpdate.IsSelected = True

    End Sub


    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Refreshes tab contents whenever the user switches tabs.
    ''' </summary>
    Private Sub TabVeldaRel_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabVeldaRel.SelectionChanged
        Dim mclsXML As New clsXML

        ' SelectionChanged is a routed event, so selectors nested inside the tabs also raise it
        ' here. The name check limits handling to the tab control itself.
        If e.Source.name = "TabVeldaRel" Then
            ' The Tag of the newly selected tab chooses the case. Settings reloads all five keys
            ' from the config.
            Select Case e.AddedItems.Item(0).Tag
                Case "Settings"
                    txtSettingsAppName.Text = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Settings", "AppName")
                    txtSettingsAppEXEName.Text = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Settings", "AppEXEName")
                    txtSettingsAddress.Text = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Server", "Address")
                    txtSettingsUpdateDataFile.Text = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Server", "UpdateDataFile")
                    txtSettingsCounter.Text = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Status", "Counter")

                Case "LiveUpdate"
                    ' Copies the name from the settings box, which may hold edits that have not
                    ' been saved.
                    txtLiveUpdateAppName.Text = txtSettingsAppName.Text

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Polls without pausing until no process matches the configured name. GetProcessesByName
    ''' expects the name without extension, so "app.exe" is searched as "app".
    ''' </summary>
    Private Sub subProcessEnd_DoWork()

        Try
            Do Until GetProcessesByName(Path.GetFileNameWithoutExtension(strAppEXEName)).Length = 0
            Loop
        Catch ex As Exception
            ' An exception ends the wait early, and the completion handler still runs.
            MsgBox(ex.Message)
        End Try

        Exit Sub

    End Sub

    Private Sub subProcessEnd_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Forms.Cursor.Current = Forms.Cursors.Default

        stkLiveUpdate.Visibility = Windows.Visibility.Visible
        stkProcessWai.Visibility = Windows.Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' strError is cleared before the worker starts because the completion handler treats an empty
    ''' strError as success.
    ''' </summary>
    Private Sub cmdLiveUpdate_Click(sender As Object, e As RoutedEventArgs) Handles cmdLiveUpdate.Click

        strError = ""

        bawBackgroundWorker = New BackgroundWorker
        bawBackgroundWorker.WorkerReportsProgress = True

        AddHandler bawBackgroundWorker.DoWork, AddressOf subLiveUpdate_DoWork
        AddHandler bawBackgroundWorker.RunWorkerCompleted, AddressOf subLiveUpdate_RunWorkerCompleted
        bawBackgroundWorker.RunWorkerAsync()

        Forms.Cursor.Current = Forms.Cursors.WaitCursor

        stkLiveUpdateOK.Visibility = Windows.Visibility.Collapsed
        stkLiveUpdateError.Visibility = Windows.Visibility.Collapsed
        stkLiveUpdateWai.Visibility = Windows.Visibility.Visible


    End Sub

    ''' <summary>
    ''' Shows the OK panel when strError is empty. Otherwise it shows the error panel with the text
    ''' of strError.
    ''' </summary>
    Private Sub subLiveUpdate_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Forms.Cursor.Current = Forms.Cursors.Default

        If strError = "" Then
            stkLiveUpdateOK.Visibility = Windows.Visibility.Visible
        Else
            stkLiveUpdateError.Visibility = Windows.Visibility.Visible
            lblLiveUpdateError.Text = strError
        End If

        stkLiveUpdateWai.Visibility = Windows.Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' Runs the whole update on the worker thread. Any step that fails sets strError, so later
    ''' steps and the completion handler can see the failure.
    ''' </summary>
    Private Sub subLiveUpdate_DoWork()
        Dim mclsXML As New clsXML
        Dim mclsFTP As New clsFTP
        Dim mxmlXMLDoc As New XmlDocument
        Dim mxmlXMLRoot As XmlNode
        Dim mxmlXMLNodes As XmlNodeList

        Dim mstrCounterNew As String = ""
        Dim mstrWebAddress As String = "https://"

        ''=================================================
        ''=================================================
        ''load File Infos

        strAppEXEName = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Settings", "AppEXEName")
        ' The config is read again here because the Settings tab may have saved new values since
        ' the window loaded.
        strAppName = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Settings", "AppName")
        strWebAddress = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Server", "Address")
        strWebUpdateDataFile = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Server", "UpdateDataFile")
        strWebCounter = mclsXML.funXMLWertLesen(strXMLConfigSettingsPath, "Status", "Counter")

        filXMLWebPath = New FileInfo(Forms.Application.StartupPath & strTrennzeichen & strWebUpdateDataFile)
        mstrWebAddress &= strWebAddress
        strError = ""

        ''=================================================
        ''=================================================
        ''start LiveUpdate

        Dim filLogFilePath As New FileInfo(Forms.Application.StartupPath & strTrennzeichen & "veldaRel.log")
        ' Passing False overwrites the log on every run, so the log only describes the latest
        ' update.
        Dim mstmLogStreamWriter As New StreamWriter(filLogFilePath.FullName, False, Encoding.UTF8)

        mstmLogStreamWriter.WriteLine("======================================================================")
        mstmLogStreamWriter.WriteLine(strAppName & " - LiveUpdate (c) by Example Software GmbH, Beispielstrasse 1, 1000 Beispielstadt")
        mstmLogStreamWriter.WriteLine("Log Date: " & Date.Now)
        mstmLogStreamWriter.WriteLine("======================================================================")

        Try
            ' Downloads the list file into the application folder. Each early exit below closes
            ' the log itself, because the final Close at the end of the method is skipped.
            If mclsFTP.funWebFileDownload(mstrWebAddress & strWebUpdateDataFile, filXMLWebPath.FullName) = False Then
                mstmLogStreamWriter.WriteLine("Error: No Internet: " & strError)
                mstmLogStreamWriter.Close()
                strError = "Error show in protocol"
                Exit Sub

            End If

            If Not filXMLWebPath.Exists() Then
                mstmLogStreamWriter.WriteLine("Error: File " & strWebUpdateDataFile & " is missing on webserver")
                mstmLogStreamWriter.Close()
                strError = "Error show in protocol"
                Exit Sub

            End If

            ' The web file must carry a non-empty Status/Counter value. Only its presence is
            ' checked here.
            mstrCounterNew = mclsXML.funXMLWertLesen(filXMLWebPath.FullName, "Status", "Counter")
            If mstrCounterNew = "" Then
                mstmLogStreamWriter.WriteLine("Error: No Counter in WebFile")
                mstmLogStreamWriter.Close()
                strError = "Error show in protocol"
                Exit Sub

            End If

            mxmlXMLDoc.Load(filXMLWebPath.FullName)
            mxmlXMLRoot = mxmlXMLDoc.DocumentElement
            ' Each FileUpdate element under the root lists one file, and its first child's text is
            ' the relative file name. That name is used both in the download URL and in the local
            ' path.
            mxmlXMLNodes = mxmlXMLRoot.SelectNodes("FileUpdate")

            If mxmlXMLNodes.Count = 0 Then
                mstmLogStreamWriter.WriteLine("Error: No files to download")
                ' This message goes straight to the error panel instead of the generic protocol
                ' hint.
                strError = "Error: No files to download"
            Else

                For mintCount = 0 To mxmlXMLNodes.Count - 1 Step +1
                    If mxmlXMLNodes.ItemOf(mintCount).ChildNodes(0).InnerText() <> "" Then

                        Try
                            ' Each download is stored under the file's name plus ".tin", so the
                            ' live file is not touched until the swap phase.
                            Dim filDownloadPath As New FileInfo((Forms.Application.StartupPath & strTrennzeichen & mxmlXMLNodes.ItemOf(mintCount).ChildNodes(0).InnerText() & ".tin"))
                            ' Rejects names that resolve outside the application folder, such as
                            ' "..\x". The loop then moves on to the next entry.
                            If Not funIsInsideFolder(Forms.Application.StartupPath, filDownloadPath.FullName) Then
                                mstmLogStreamWriter.WriteLine("Error: File Download: " & mxmlXMLNodes(mintCount).ChildNodes(0).InnerText() & " is outside the application folder")
                                strError = "Error show in protocol"
                                Continue For
                            End If

                            ' A leftover .tin from an earlier run is removed first. If it cannot
                            ' be removed, the entry is skipped and marked as failed.
                            If filDownloadPath.Exists Then
                                Try
                                    filDownloadPath.Delete()
                                Catch ex As Exception
                                    mstmLogStreamWriter.WriteLine("Error: " & ex.Message)
                                    strError = "Error show in protocol"
                                    Continue For
                                End Try

                            End If

                            ' A failed download marks the run as failed but still lets the
                            ' remaining entries download.
                            If mclsFTP.funWebFileDownload((mstrWebAddress & mxmlXMLNodes.ItemOf(mintCount).ChildNodes(0).InnerText()), filDownloadPath.FullName) Then
                                mstmLogStreamWriter.WriteLine("OK: File Download: " & mxmlXMLNodes(mintCount).ChildNodes(0).InnerText())
                            Else
                                mstmLogStreamWriter.WriteLine("Error: File Download: " & mxmlXMLNodes(mintCount).ChildNodes(0).InnerText() & " is missing on webserver")
                                mstmLogStreamWriter.WriteLine("Error: " & strError)
                                strError = "Error show in protocol"
                            End If

                        Catch ex As Exception
                            mstmLogStreamWriter.WriteLine("Error: " & ex.Message)
                            strError = "Error show in protocol"
                        End Try

                    End If

                Next

            End If

            ''Delete WebFile
            Try
                ' The list file is removed whether or not the downloads succeeded.
                filXMLWebPath.Delete()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            ' The swap runs only when every step so far succeeded. It covers every *.tin file in
            ' the folder, not only those downloaded in this run.
            If strError = "" Then
                For Each strExeFile As String In Directory.GetFiles(Forms.Application.StartupPath, "*.tin")

                    ' The target is the .tin path with that extension stripped. For example,
                    ' "app.exe.tin" targets "app.exe".
                    Dim filProgramFilePath As New FileInfo(Path.GetDirectoryName(strExeFile) & strTrennzeichen & Path.GetFileNameWithoutExtension(strExeFile))
                    Dim filNewFilePath As New FileInfo(strExeFile)

                    If filProgramFilePath.Exists Then

                        Try
                            ' An existing .old is deleted first, so that the rename below has a
                            ' free name to use.
                            If File.Exists(filProgramFilePath.FullName & ".old") Then
                                Try
                                    File.Delete(filProgramFilePath.FullName & ".old")
                                Catch ex As Exception
                                    mstmLogStreamWriter.WriteLine("Error: " & ex.Message)
                                    strError = "Error show in protocol"
                                    Continue For
                                End Try
                            End If

                            Try
                                ' The current file becomes "app.exe.old". Any failure here skips
                                ' this file and marks the run as failed.
                                filProgramFilePath.MoveTo(filProgramFilePath.FullName & ".old")
                            Catch ex As Exception
                                mstmLogStreamWriter.WriteLine("Error: " & ex.Message)
                                strError = "Error show in protocol"
                                Continue For
                            End Try

                        Catch ex As Exception
                            mstmLogStreamWriter.WriteLine("Error: " & ex.Message)
                            strError = "Error show in protocol"
                            Continue For

                        End Try

                    End If

                    ' MoveTo updated the earlier FileInfo to point at the .old path, so a new
                    ' instance is built for the target path.
                    filProgramFilePath = New FileInfo(Path.GetDirectoryName(strExeFile) & strTrennzeichen & Path.GetFileNameWithoutExtension(strExeFile))
                    If filProgramFilePath.Exists = False Then

                        Try
                            ' Moves "app.exe.tin" into place as "app.exe".
                            filNewFilePath.MoveTo(filProgramFilePath.FullName)
                        Catch ex As Exception
                            mstmLogStreamWriter.WriteLine("Error: " & ex.Message)
                            strError = "Error show in protocol"
                            Continue For
                        End Try

                        Try
                            ' Failure to delete the backup is ignored, so a .old file may remain
                            ' until the next run removes it at the step above.
                            File.Delete(filProgramFilePath.FullName & ".old")
                        Catch
                        End Try

                    End If
                Next

            End If

        Catch ex As Exception
            ' Any exception not caught in the inner blocks is logged here and marks the run as
            ' failed.
            mstmLogStreamWriter.WriteLine("Error: " & ex.Message)
            strError = "Error show in protocol"

        End Try

        mstmLogStreamWriter.Close()
    End Sub

    ''' <summary>
    ''' Checks that a path lies under a base folder. Both paths are resolved to full form, and the
    ''' base always ends with exactly one separator.
    ''' </summary>
    Private Shared Function funIsInsideFolder(ByVal strBasePath As String, ByVal strFilePath As String) As Boolean
        ' The separator keeps sibling folders from matching. For example, base "C:\App" becomes
        ' "C:\App\", which does not prefix "C:\AppOther\x".
        Dim strBase As String = Path.GetFullPath(strBasePath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(strFilePath).StartsWith(strBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Writes the five Settings boxes back to the config. The next update run reads them again from
    ''' the file.
    ''' </summary>
    Private Sub cmdSettingsSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSettingsSave.Click
        Dim mclsXML As New clsXML

        mclsXML.funXMLWertSchreiben(strXMLConfigSettingsPath, "Settings", "AppName", txtSettingsAppName.Text)
        mclsXML.funXMLWertSchreiben(strXMLConfigSettingsPath, "Settings", "AppEXEName", txtSettingsAppEXEName.Text)
        mclsXML.funXMLWertSchreiben(strXMLConfigSettingsPath, "Server", "Address", txtSettingsAddress.Text)
        mclsXML.funXMLWertSchreiben(strXMLConfigSettingsPath, "Server", "UpdateDataFile", txtSettingsUpdateDataFile.Text)
        mclsXML.funXMLWertSchreiben(strXMLConfigSettingsPath, "Status", "Counter", txtSettingsCounter.Text)

    End Sub

    ''' <summary>
    ''' Reveals the settings panel only when the entered password equals the fixed value. A wrong
    ''' entry changes nothing.
    ''' </summary>
    Private Sub cmdSettingsPasswort_Click(sender As Object, e As RoutedEventArgs) Handles cmdSettingsPasswort.Click
        If txtSettingsPasswort.Password = "<settings-password>" Then
            stkSettingsPasswort.Visibility = Windows.Visibility.Collapsed
            stkSettings.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Opens the log through Process.Start, which uses the shell's file association. Any failure,
    ''' such as the log not existing yet, is ignored.
    ''' </summary>
    Private Sub cmdProtocol_Click(sender As Object, e As RoutedEventArgs) Handles cmdProtocol.Click

        Try
            Start(Forms.Application.StartupPath & strTrennzeichen & "veldaRel.log")
        Catch
        End Try

    End Sub

End Class
