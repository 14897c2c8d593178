' Shows a short info window about available family updates, filling four labels with the installed
' family version and the new version. The language switch picks the label texts, and only the
' "deutsch" branch also sets the window title. A timer closes the window by itself after eight
' seconds. The Closed handler stops and unhooks that timer however the window was closed.
Imports System.Threading
Imports System.Windows.Interop

Public Class wpfTinFamilyUpdateInfo

    ''' <summary>
    ''' Closing here raises Closed, which stops the auto-close timer so it cannot call Close again
    ''' on a closed window.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' The label texts depend on modDeklaration.strSprache and on two version strings that must
    ''' already be set in modVersion and modDeklaration.
    ''' </summary>
    Private Sub wpfTinFamilyUpdateInfo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim objTinXML As New TinINI.clsINI

        Select Case modDeklaration.strSprache

            Case "deutsch"

                lblText1.Content = modDeklaration.strProgrammName
                Me.Title = modDeklaration.strProgrammName & " Info"
                ' The installed version comes from modVersion.strFamilyVersionsNummer and the
                ' offered version from modDeklaration.strURLStatusFamily, joined as plain text.
                lblText1.Content = "Neue Familien verfügbar: Aktuell: Version " & modVersion.strFamilyVersionsNummer & " Neu: Version " & modDeklaration.strURLStatusFamily
                lblText2.Content = "Um neue Funktionen und Verbesserungen zu nutzen,"
                lblText3.Content = "aktualisieren Sie die Stammdaten Bitte unter:"
                lblText4.Content = "Tools > Support > Family Update"

            Case "francaise"

                lblText1.Content = "Neue Familien verfügbar: Aktuell: Version " & modVersion.strFamilyVersionsNummer & " Neu: Version " & modDeklaration.strURLStatusFamily
                lblText2.Content = "Um neue Funktionen und Verbesserungen zu nutzen,"
                lblText3.Content = "aktualisieren Sie die Stammdaten Bitte unter:"
                lblText4.Content = "Tools > Support > Family Update"

            Case "italiano"

                lblText1.Content = "Neue Familien verfügbar: Aktuell: Version " & modVersion.strFamilyVersionsNummer & " Neu: Version " & modDeklaration.strURLStatusFamily
                lblText2.Content = "Um neue Funktionen und Verbesserungen zu nutzen,"
                lblText3.Content = "aktualisieren Sie die Stammdaten Bitte unter:"
                lblText4.Content = "Tools > Support > Family Update"


            ' Any other language value falls through to here, including an empty one.
            Case Else

                lblText1.Content = "Neue Familien verfügbar: Aktuell: Version " & modVersion.strFamilyVersionsNummer & " Neu: Version " & modDeklaration.strURLStatusFamily
                lblText2.Content = "Um neue Funktionen und Verbesserungen zu nutzen,"
                lblText3.Content = "aktualisieren Sie die Stammdaten Bitte unter:"
                lblText4.Content = "Tools > Support > Family Update"


        End Select


        ' A DispatcherTimer raises Tick on the window's UI thread, so dt_Tick may call Close
        ' directly without marshalling.
        Dim dt As New System.Windows.Threading.DispatcherTimer()

        ' Hook up the Tick event for the timer.  
        AddHandler dt.Tick, AddressOf dt_Tick

        ' Set the Interval to 8 seconds (8000 milliseconds).
        dt.Interval = TimeSpan.FromMilliseconds(8000)
        dt.IsEnabled = True

        ' Stop the timer and unhook it once the window has closed, whichever way it closed.
        AddHandler Me.Closed, Sub(s As Object, a As EventArgs)
                                  dt.Stop()
                                  RemoveHandler dt.Tick, AddressOf dt_Tick
                              End Sub

    End Sub

    ''' <summary>
    ''' The first tick closes the window, and the Closed handler then stops the timer, so the timer
    ''' never ticks a second time.
    ''' </summary>
    Sub dt_Tick(ByVal sender As Object, ByVal e As EventArgs)

        '--- Stoppstoppstopp
        Me.Close()


    End Sub

End Class
