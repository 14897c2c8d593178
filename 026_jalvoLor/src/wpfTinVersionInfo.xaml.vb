' Shows an update notice. On load it fills four labels according to strSprache, putting in the
' current and new build numbers. It then starts a timer that closes the window after eight
' seconds, and OK closes it sooner. Closing stops the timer and detaches its handler, whichever
' way the window was closed.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Runtime.CompilerServices
Imports Autodesk.Revit.Creation
Imports Microsoft.VisualBasic
Imports Autodesk.Revit.DB
Partial Public Class wpfTinVersionInfo
    Inherits Window

    ''' <summary>
    ''' Closing early still raises Closed, so the timer is stopped here as well.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    Private Sub wpfTinVersionInfo_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        Dim objINI As New clsINI
        ' The recognised values are "deutsch", "francaise" and "italiano". Any other value,
        ' including empty, gets the same German text as "deutsch". Labels 2 to 4 are identical in
        ' every branch.
        Select Case strSprache
            Case "deutsch"
                lblText1.Content = strProgrammName
                Me.Title = strProgrammName & " Info"
                ' strVersionsNummer is shown as the current build and strURLStatus as the new one.
                lblText1.Content = "Neue Version verfügbar: Aktuell: Build " & strVersionsNummer & " Neu: Build " & strURLStatus
                lblText2.Content = "Um neue Funktionen und Verbesserungen zu nutzen,"
                lblText3.Content = "aktualisieren Sie die Software Bitte unter:"
                lblText4.Content = "Tools > Support > LiveUpdate"
            Case "francaise"
                lblText1.Content = "Nouvelle version disponible : Actuelle : Build " & strVersionsNummer & " Nouvelle : Build " & strURLStatus
                lblText2.Content = "Um neue Funktionen und Verbesserungen zu nutzen,"
                lblText3.Content = "aktualisieren Sie die Software Bitte unter:"
                lblText4.Content = "Tools > Support > LiveUpdate"
            Case "italiano"
                lblText1.Content = "Una nuova versione disponibile: Attuale: Build " & strVersionsNummer & " Nuovo: Build " & strURLStatus
                lblText2.Content = "Um neue Funktionen und Verbesserungen zu nutzen,"
                lblText3.Content = "aktualisieren Sie die Software Bitte unter:"
                lblText4.Content = "Tools > Support > LiveUpdate"
            Case Else
                lblText1.Content = "Neue Version verfügbar: Aktuell: Build " & strVersionsNummer & " Neu: Build " & strURLStatus
                lblText2.Content = "Um neue Funktionen und Verbesserungen zu nutzen,"
                lblText3.Content = "aktualisieren Sie die Software Bitte unter:"
                lblText4.Content = "Tools > Support > LiveUpdate"
        End Select

        ' A DispatcherTimer raises Tick on the UI thread, so dt_Tick can close the window
        ' directly. IsEnabled=True starts it, and the first Tick comes after 8000 ms.
        Dim minuteTimer As System.Windows.Threading.DispatcherTimer
        minuteTimer = New System.Windows.Threading.DispatcherTimer()
        AddHandler minuteTimer.Tick, AddressOf Me.dt_Tick
        minuteTimer.Interval = TimeSpan.FromMilliseconds(8000)
        minuteTimer.IsEnabled = True
        ' The lambda captures the local timer. Stopping it and removing the handler on Closed
        ' keeps Tick from calling Close on a window that is already closed.
        AddHandler Me.Closed, Sub(s, a)
                                  minuteTimer.Stop()
                                  RemoveHandler minuteTimer.Tick, AddressOf Me.dt_Tick
                              End Sub

    End Sub

    ''' <summary>
    ''' Closing raises Closed, which stops the timer, so under normal use this runs at most once.
    ''' </summary>
    Public Sub dt_Tick(sender As Object, e As EventArgs)
        Me.Close()

    End Sub

End Class
