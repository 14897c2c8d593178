' Shows an info window with program, path and OS details, and can save them as a text report. On
' load, it reads the family and template paths from the global and local INI files through clsINI
' and fills the text boxes. It also sets the template checkbox from a flag in the local INI. The
' button writes a UTF-8 report from those same text boxes, so it relies on the Loaded handler
' having filled them. It then opens the report and closes the window.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports TinINI
Imports System.Runtime.InteropServices

Partial Public Class wpfTinInfo

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie nach dem InitializeComponent()-Aufruf Initialisierungen hinzu.

    End Sub

    Private Sub wpfTinInfo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim objINI As New clsINI

        txtVersion.Text = strProgrammName & " (" & strVersionsNummer & ")"
        txtFamilienProjektBox.Text = objINI.Browser_ProgrammPath_Family(strBrowserGlobalINIPath)
        txtFamilienFirma.Text = objINI.Browser_ProgrammPath_Family_Firma(strBrowserGlobalINIPath)
        txtFirmaTemplate.Text = objINI.Browser_ProgrammPath_Template_Firma(strBrowserLokalINIPath)

        ' With no company template path stored, the local INI flag is written back as "0" and the
        ' box is cleared. Otherwise the box is checked only when the flag equals "1".
        If txtFirmaTemplate.Text = "" Then
            objINI.Browser_Vorgaben_Template_Firma(strBrowserLokalINIPath) = "0"
            chkFirmaTemplate.IsChecked = False
        Else
            If objINI.Browser_Vorgaben_Template_Firma(strBrowserLokalINIPath) = "1" Then
                chkFirmaTemplate.IsChecked = True
            Else
                chkFirmaTemplate.IsChecked = False
            End If
        End If

        chkFirmaTemplate.IsEnabled = True

        txtOS.Text = My.Computer.Info.OSFullName

    End Sub

    '---------------------------------------------------------------------------
    ' Aktion: Info CSV Datei schreiben
    ' Datum : 11.11.2014
    '---------------------------------------------------------------------------
    Private Sub cmdInfo_Click(sender As Object, e As RoutedEventArgs) Handles cmdInfo.Click
        Dim intBit As Integer = 0
        Dim objINI As New clsINI
        Dim objFiles As StreamWriter
        Dim f As FileInfo
        Dim strPfadCSV As String = ""

        Dim frmFolderDialog As New Forms.FolderBrowserDialog()

        If frmFolderDialog.ShowDialog() = Forms.DialogResult.OK Then
            strPfadCSV = frmFolderDialog.SelectedPath
        Else
            Exit Sub
        End If

        ' The name joins the chosen folder, strTrennzeichen, the current date as yyyy-MM-dd, a
        ' fixed tag and the machine name. For example, a machine PC1 gives
        ' "<date>_ProjectBox18_PC1.txt" inside the folder.
        f = New FileInfo(strPfadCSV & strTrennzeichen & Format(Now(), "yyyy-MM-dd") & "_ProjectBox18_" & System.Environment.MachineName & ".txt")
        If f.Exists Then
            ' The existing file is deleted only after OK. Cancel leaves it untouched and writes
            ' nothing.
            If MsgBox("Datei existiert bereits! Überschreiben?", vbOKCancel) = MsgBoxResult.Ok Then
                f.Delete()
            Else
                Exit Sub
            End If
        End If

        ' False opens the file for overwriting rather than appending.
        objFiles = New StreamWriter(f.FullName, False, Encoding.UTF8)

        objFiles.WriteLine("======================================================================")
        objFiles.WriteLine(strProgrammName)
        objFiles.WriteLine()
        objFiles.WriteLine("======================================================================")

        objFiles.WriteLine("[OS Version]")
        objFiles.WriteLine()
        objFiles.WriteLine("OS:                   " & My.Computer.Info.OSFullName)

        ' Bitness comes from the pointer size of the running process: 8 bytes reports 64, any
        ' other size reports 32.
        If Marshal.SizeOf(GetType(IntPtr)) = 8 Then
            objFiles.WriteLine("Bit:                  64")
        Else
            objFiles.WriteLine("Bit:                  32")
        End If

        objFiles.WriteLine("SP:                   " & My.Computer.Info.OSVersion)
        ' Bytes are divided by 10^9 and rounded to whole units. For example, 17,179,869,184 bytes
        ' gives 17.18, which is reported as 17 GByte.
        objFiles.WriteLine("Memory:               " & Math.Round(My.Computer.Info.TotalPhysicalMemory / 1000000000, 0) & " GByte")
        objFiles.WriteLine("======================================================================")

        objFiles.WriteLine("[" & strProgrammName & " Version]")
        objFiles.WriteLine()
        objFiles.WriteLine("Build:                " & strVersionsNummer)
        objFiles.WriteLine("======================================================================")

        objFiles.WriteLine("[Systempfade]")
        objFiles.WriteLine()
        objFiles.WriteLine("Familien ProjectBox:  " & txtFamilienProjektBox.Text)
        objFiles.WriteLine("Eigene Familien:      " & txtFamilienFirma.Text)
        objFiles.WriteLine("Eigene Vorlage:       " & txtFirmaTemplate.Text)

        ' IsChecked is a nullable Boolean, and VB treats Nothing as False here, so an undetermined
        ' box reports "Nein".
        If chkFirmaTemplate.IsChecked Then
            objFiles.WriteLine("Nur diese Vorlage:    JA")
        Else
            objFiles.WriteLine("Nur diese Vorlage:    Nein")
        End If

        objFiles.WriteLine("======================================================================")

        ' Closing flushes the buffered text, so the file is complete before it is opened below.
        objFiles.Close()

        Try
            ' Starting a file path opens it with its associated program. A failure only shows a
            ' message, and the window still closes.
            Process.Start(f.FullName)
        Catch
            MsgBox("error code 2011")
        End Try

        Me.Close()

    End Sub


End Class
