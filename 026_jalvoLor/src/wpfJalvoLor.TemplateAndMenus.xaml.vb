Imports TinINI.clsINI
Imports System.IO
Imports System.Xml
Imports TinINI.clsXML
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Media

Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl

#Region "subProzeduren"

    Sub subReadFromTemplate()
        'Open Ini
        Dim myIni As New TinINI.clsINI
        If myIni.Browser_Projekt_FromTemplate(strBrowserLokalINIPath) = "1" Then
            ribAllecmdFromTemplate.IsChecked = True
            ribArcmdFromTemplate.IsChecked = True
            ribHzcmdFromTemplate.IsChecked = True
            ribLucmdFromTemplate.IsChecked = True
            ribSacmdFromTemplate.IsChecked = True
            ribElektrocmdFromTemplate.IsChecked = True
            Dim procimgFromTemplate As System.Windows.Media.ImageSource
            procimgFromTemplate = New System.Windows.Media.Imaging.BitmapImage(New Uri("/JalvoLor;component/Images/64-VonProjekt.png", UriKind.RelativeOrAbsolute))
            ribAllecmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribAllecmdFromTemplate.ToolTip = strToolTip13
            ribArcmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribArcmdFromTemplate.ToolTip = strToolTip13
            ribHzcmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribHzcmdFromTemplate.ToolTip = strToolTip13
            ribLucmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribLucmdFromTemplate.ToolTip = strToolTip13
            ribSacmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribSacmdFromTemplate.ToolTip = strToolTip13
            'FromTemplate
            ribElektrocmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribElektrocmdFromTemplate.ToolTip = strToolTip13
            If Not listTemplate Is Nothing Then
                Try
                    mywpfJalvoLor.subBauteileTooltipErstellen(listTemplate)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            End If
        Else
            ribAllecmdFromTemplate.IsChecked = False
            ribArcmdFromTemplate.IsChecked = False
            ribHzcmdFromTemplate.IsChecked = False
            ribLucmdFromTemplate.IsChecked = False
            ribSacmdFromTemplate.IsChecked = False
            ribElektrocmdFromTemplate.IsChecked = False
            Dim procimgFromTemplate As System.Windows.Media.ImageSource
            procimgFromTemplate = New System.Windows.Media.Imaging.BitmapImage(New Uri("/JalvoLor;component/Images/16-Revit.png", UriKind.RelativeOrAbsolute))
            ribAllecmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribAllecmdFromTemplate.ToolTip = strToolTip14
            ribArcmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribArcmdFromTemplate.ToolTip = strToolTip14
            ribHzcmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribHzcmdFromTemplate.ToolTip = strToolTip14
            ribLucmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribLucmdFromTemplate.ToolTip = strToolTip14
            ribSacmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribSacmdFromTemplate.ToolTip = strToolTip14
            ribElektrocmdFromTemplate.SmallImageSource = procimgFromTemplate
            ribElektrocmdFromTemplate.ToolTip = strToolTip14
            Try
                If Not listProject Is Nothing Then
                    If Not rap_Document Is Nothing Then
                        listProject.Clear()
                        Dim fec As New Autodesk.Revit.DB.FilteredElementCollector(rap_Document)
                        fec.OfClass(GetType(Autodesk.Revit.DB.ViewSchedule))
                        For Each catalogue As Autodesk.Revit.DB.ViewSchedule In fec
                            listProject.Add(catalogue.Name)
                        Next
                        listProject.Sort()
                    End If
                    mywpfJalvoLor.subBauteileTooltipErstellen(listProject)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End If
    End Sub

#End Region

#Region "Icons"

    Private Sub ribcmdFromTemplate_Click(sender As Object, e As RoutedEventArgs) Handles ribAllecmdFromTemplate.Click, ribArcmdFromTemplate.Click, ribHzcmdFromTemplate.Click, ribLucmdFromTemplate.Click, ribSacmdFromTemplate.Click, ribElektrocmdFromTemplate.Click
        Dim myIni As New TinINI.clsINI
        If sender.IsChecked = True Then
            myIni.Browser_Projekt_FromTemplate(strBrowserLokalINIPath) = "1"

        Else
            myIni.Browser_Projekt_FromTemplate(strBrowserLokalINIPath) = "0"

        End If
        subReadFromTemplate()

    End Sub

    Private Sub ribmnuLiveUpdate_Click(sender As Object, e As RoutedEventArgs) Handles ribmnuLiveUpdate.Click
        Dim msgAntwort As String
        Try

            Dim msgTitel As String
            Dim intAntwort As String
            Dim XlStyleMB As String
            Dim strPresent As String
            msgTitel = strDialog4 & vbNewLine & strDialog5
            XlStyleMB = vbYesNo + vbDefaultButton2
            strPresent = "LiveUpdate"
            intAntwort = MsgBox(msgTitel, XlStyleMB, strPresent)
            If intAntwort = vbYes Then
                Dim doc As XmlDocument = New XmlDocument
                'file where the configuration is stored
                doc.Load(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & strTrennzeichen & "veldaRelSettings.xml")
                Dim ParentNode As XmlNode = doc.DocumentElement("Status")
                Dim NewElement As XmlElement = doc.CreateElement("Counter")
                NewElement.InnerText = strVersionsNummer
                ParentNode.ReplaceChild(NewElement, ParentNode.FirstChild)
                Try
                    doc.Save(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & strTrennzeichen & "veldaRelSettings.xml")
                Catch
                    MsgBox("Sie brauchen Administratoren Rechte um diese Funktion auszuführen!!!")
                    msgAntwort = "Nein"
                    Exit Sub
                End Try
                Try
                    Dim process As Process = Nothing
                    Dim pInfo As New ProcessStartInfo
                    pInfo.FileName = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & strTrennzeichen & "\veldaRel.exe"
                    If System.Environment.OSVersion.Version.Major >= 6 Then
                        pInfo.Verb = "runas"
                    Else
                        MsgBox("Sie brauchen Administratoren Rechte um diese Funktion auszuführen!!!")
                        msgAntwort = "Nein"
                        Exit Sub
                    End If
                    pInfo.Arguments = ""
                    pInfo.WindowStyle = ProcessWindowStyle.Normal
                    pInfo.UseShellExecute = True


                    Try
                        process = Process.Start(pInfo)
                    Catch exp As Exception
                        System.Windows.MessageBox.Show(exp.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Finally
                        If process IsNot Nothing Then process.Dispose()
                    End Try

                Catch
                    msgAntwort = "Nein"
                    Exit Sub
                End Try
            Else
                msgAntwort = "Nein"
                Exit Sub

            End If

        Catch exL As Exception
            msgAntwort = "Nein"
            MsgBox(exL.Message)

        End Try

    End Sub


    Private Sub wpfJalvoLor_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Dim source As PresentationSource = PresentationSource.FromVisual(Me)
        Dim m As Matrix = source.CompositionTarget.TransformToDevice()
        dblDisplayScallX = m.M11
        dblDisplayScallY = m.M22

        gridMaster.Width = Width
        gridMaster.Height = Height

    End Sub

    ''' <summary>
    ''' Kombi
    ''' </summary>
    Private Sub ribElektrocmdKombi_Click(sender As Object, e As RoutedEventArgs) Handles ribElektrocmdKombi.Click
        Try
            mywpfTinELSwitchGroup = New SystemSettingsWindow
            mywpfTinELSwitchGroup.Show()
        Catch exL As Exception
            MsgBox(exL.Message)
        End Try

    End Sub

    Private Sub ribmnuFamilyUpdate_Click(sender As Object, e As RoutedEventArgs) Handles ribmnuFamilyUpdate.Click
#Region "OnlineUpdate"

        Dim strURLAppPath As String = "www.pelleza.ch/LiveUpdateRevit/FamilyUpdate" & strProjectBoxVersionNummer & "/"
        Dim strURLFileName As String = ""
        Dim strURLFileName7zr As String = "7za.exe"
        Dim myXML As New TinINI.clsXML
        Dim strURLAppPathXML As String = "www.pelleza.ch/LiveUpdateRevit/FamilyUpdate" & strProjectBoxVersionNummer & "/"
        Dim strURLAppFileNameXML As String = "tinFamilyUpdate.xml"

        strFamilyVersionsNummer = "0"
        strURLStatusFamily = "0"
        If File.Exists(strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.xml") Then
            strFamilyVersionsNummer = myXML.funXMLWertLesen(strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.xml", "Status", "Counter").Trim
        Else
            myXML.funXMLWertSchreiben(strBrowserFamilyPath & strTrennzeichen & "tinFamilyUpdate.xml", "Status", "Counter", strFamilyVersionsNummer)
        End If

        Try
            Dim [MyClass] As New clsTinCommands
            strURLAppPathXML = "http://" & strURLAppPathXML
            If [MyClass].funWebFileDownload(strURLAppPathXML & strURLAppFileNameXML, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & strURLAppFileNameXML) Then
                If File.Exists(My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & strURLAppFileNameXML) Then
                    strURLStatusFamily = myXML.funXMLWertLesen(My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & strURLAppFileNameXML, "Status", "Counter").Trim
                End If

            Else
                MsgBox("Die Versionsdatei konnte nicht heruntergeladen werden!!!")
                Exit Sub
            End If
        Catch exL As Exception
            MsgBox(exL.Message)
            Exit Sub
        End Try

        If CDbl(strFamilyVersionsNummer) >= CDbl(strURLStatusFamily) Then
            MsgBox(strDialog16)
            Exit Sub

        End If


        Dim myLanguage As String = strSprache
        Select Case myLanguage
            Case "deutsch"
                strURLFileName = "tinFamilyUpdateDE.zip"
            Case "francaise"
                strURLFileName = "tinFamilyUpdateFR.zip"
            Case "italiano"
                strURLFileName = "tinFamilyUpdateIT.zip"
            Case "english"
                strURLFileName = "tinFamilyUpdateEN.zip"
            Case ""
                System.Windows.Forms.MessageBox.Show(strDialog23)
                Exit Sub
        End Select

        If strURLAppPath = "" Or strURLFileName = "" Then
        Else

            Try

                Dim cdlg As String = strDialog15
                Dim XlStyleMB As String = vbYesNo + vbDefaultButton2
                Dim intAntwort As String
                Dim strPresent As String
                strPresent = "Family Updater"

                intAntwort = MsgBox(cdlg, XlStyleMB, strPresent)
                If intAntwort = vbYes Then
                    Dim MyCommands As New clsTinCommands
                    strURLAppPath = "https://" & strURLAppPath
                    MyCommands.funWebFileDownload(strURLAppPath & strURLFileName7zr, Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & strTrennzeichen & strURLFileName7zr)
                    If MyCommands.funWebFileDownload(strURLAppPath & strURLFileName, Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & strTrennzeichen & strURLFileName) Then
                        MsgBox(strDialog14)
                    End If

                Else
                    Exit Sub

                End If

            Catch exL As Exception
                MsgBox(exL.Message)
            End Try

        End If

#End Region

    End Sub

#Region "E-Anreihen Family"

    Private Sub ribElektrocmdAnreihen_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ribHzcmdAnreihen.PreviewMouseLeftButtonDown, ribLucmdAnreihen.PreviewMouseLeftButtonDown, ribSacmdAnreihen.PreviewMouseLeftButtonDown, ribElektrocmdAnreihen.PreviewMouseLeftButtonDown
        strDragCommands = "E-AnreihenSelect"
        DragDrop.DoDragDrop(Me, strRFAName, DragDropEffects.Copy)
        Dim dropHandler = New LoadedFamilyDropHandler
        Autodesk.Revit.UI.UIApplication.DoDragDrop(strRFAName, dropHandler)

    End Sub


#End Region

    Private Sub ribmnuInfo_Click(sender As Object, e As RoutedEventArgs) Handles ribmnuInfo.Click
        Try
            Dim newwindow As New wpfTinInfo
            newwindow.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
#End Region

End Class
