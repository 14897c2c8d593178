' Edits the relative X and Y values kept in the local browser INI file, and an offset value that
' is only held in memory. On load, empty INI values get defaults that are written back at once.
' Any leading minus sign is split off into a plus/minus toggle whose Tag ("1" plus, "0" minus) and
' image must change together. On confirm, the sign is put back in front, the values are written to
' the INI, and commas become dots before the values are handed to the modDeklaration globals.
' Cancel closes the window without writing anything further.
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging

Public Class wpfTinELRelativ

    ''' <summary>
    ''' Setting e.Handled to True blocks the typed text, and that happens when it holds any
    ''' character outside 0-9; for example "5" passes, while "a", "," and "-" are blocked.
    ''' </summary>
    Private Sub IsTextNumeric(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)

        e.Handled = IsTextNumeric(e.Text)
    End Sub
    ''' <summary>
    ''' Returns True when str contains a forbidden character, which is the case the event handler
    ''' must reject.
    ''' </summary>
    Private Shared Function IsTextNumeric(str As System.String) As Boolean
        '--- Regulärer Ausdruck, vorhanden sind nur gültige Zahleingaben
        Dim rex As New System.Text.RegularExpressions.Regex("[^0-9]")
        Return rex.IsMatch(str)
    End Function

    ''' <summary>
    ''' Textbox prüfen ( NUR Zahlen)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub IsTextNumericDot(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)

        e.Handled = IsTextNumericDot(e.Text)

    End Sub

    ''' <summary>
    ''' Textbox prüfen ( NUR Zahlen ; PUNKT, ZAHLEN)
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function IsTextNumericDot(str As System.String) As Boolean

        '--- Für Gültige Zahleingaben mit "." und ohne führende "+" und "-"
        Dim rex As New System.Text.RegularExpressions.Regex("[^.0-9]") 'regulärer Ausdruck

        Return rex.IsMatch(str)

    End Function


    Private Sub subHilfe(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        Try

        Catch

        End Try

    End Sub
    ''' <summary>
    ''' Reads X and Y from the INI at modDeklaration.strBrowserLokalINIPath, filling defaults first
    ''' so that the sign check below always has at least one character to look at.
    ''' </summary>
    Private Sub wpfTinPlanRelativ_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim objIni As New TinINI.clsINI

        '--- Spracheinlesen 
        modSprache.subSprache("MaskewpfTinELRelativ")

        Dim strRelativX As String = objIni.Browser_Programm_RelativX(modDeklaration.strBrowserLokalINIPath)
        Dim strRelativY As String = objIni.Browser_Programm_RelativY(modDeklaration.strBrowserLokalINIPath)

        ' A missing X becomes "1.5" and is saved immediately, so a later Cancel still leaves the
        ' default in the INI.
        If strRelativX = "" Then
            strRelativX = "1.5"
            objIni.Browser_Programm_RelativX(modDeklaration.strBrowserLokalINIPath) = strRelativX
        End If

        ' A stored "-1.5" shows "1.5" in txtX with Tag "0" and the minus image, while "1.5" shows
        ' unchanged with Tag "1".
        If strRelativX.Substring(0, 1) = "-" Then

            txtX.Text = strRelativX.Remove(0, 1)
            cmdXPlusMinus.Tag = "0"
            imgXPlusMinus.Source = New BitmapImage(New Uri("/jalvoLor;component/" & "Images/64-Minus.png", UriKind.RelativeOrAbsolute))

        Else

            txtX.Text = strRelativX
            cmdXPlusMinus.Tag = "1"
            imgXPlusMinus.Source = New BitmapImage(New Uri("/jalvoLor;component/" & "Images/64-Plus.png", UriKind.RelativeOrAbsolute))

        End If

        ' Y follows the same pattern, with a default of "0.8".
        If strRelativY = "" Then
            strRelativY = "0.8"
            objIni.Browser_Programm_RelativY(modDeklaration.strBrowserLokalINIPath) = strRelativY
        End If

        If strRelativY.Substring(0, 1) = "-" Then

            txtY.Text = strRelativY.Remove(0, 1)
            cmdYPlusMinus.Tag = "0"
            imgYPlusMinus.Source = New BitmapImage(New Uri("/jalvoLor;component/" & "Images/64-Minus.png", UriKind.RelativeOrAbsolute))

        Else

            txtY.Text = strRelativY
            cmdYPlusMinus.Tag = "1"
            imgYPlusMinus.Source = New BitmapImage(New Uri("/jalvoLor;component/" & "Images/64-Plus.png", UriKind.RelativeOrAbsolute))

        End If

    End Sub

    ''' <summary>
    ''' Confirms the edits: the sign is restored from each toggle's Tag, the values are saved, and
    ''' the globals are updated.
    ''' </summary>
    Private Sub cmdRight_Click(sender As Object, e As RoutedEventArgs) Handles cmdRight.Click

        Dim objINI As New TinINI.clsINI
        Dim strRelativX As String = txtX.Text
        Dim strRelativY As String = txtY.Text

        ' Only Tag "0" counts as minus, so txtX "2,5" with Tag "0" becomes "-2,5".
        If cmdXPlusMinus.Tag = "0" Then
            strRelativX = "-" & strRelativX
        End If

        If cmdYPlusMinus.Tag = "0" Then
            strRelativY = "-" & strRelativY
        End If

        ' The INI receives the text before the comma replacement, so it keeps exactly what was
        ' entered, for example "-2,5".
        objINI.Browser_Programm_RelativX(modDeklaration.strBrowserLokalINIPath) = strRelativX
        objINI.Browser_Programm_RelativY(modDeklaration.strBrowserLokalINIPath) = strRelativY

        ' Continuing the example, "-2,5" becomes "-2.5" before it is assigned to the global.
        strRelativX = Replace(strRelativX, ",", ".")
        strRelativY = Replace(strRelativY, ",", ".")

        modDeklaration.dblELRelativX = strRelativX
        modDeklaration.dblELRelativY = strRelativY


        '--- Nicht speichern, Anreihen Versatz
        modDeklaration.strELAnreihenVersatz = txtVersatz.Text.Trim
        modDeklaration.strELAnreihenVersatz = Replace(modDeklaration.strELAnreihenVersatz, ",", ".")

        Me.Close()

    End Sub

    ''' <summary>
    ''' DragMove lets the window be moved by dragging anywhere on it, and any exception it raises is
    ''' discarded so that a failed drag does nothing.
    ''' </summary>
    Private Sub wpfTinPlanRelativ_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles MyBase.MouseLeftButtonDown, Me.MouseLeftButtonDown
        Try
            Me.DragMove()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Cancel leaves the INI and the globals as they were, apart from any defaults that the Loaded
    ''' handler already wrote.
    ''' </summary>
    Private Sub cmdAbbrechen_Click(sender As Object, e As RoutedEventArgs) Handles cmdAbbrechen.Click

        Me.Close()
    End Sub

    ''' <summary>
    ''' Flips the sign flag: Tag "0" becomes "1" with the plus image, and any other Tag becomes "0"
    ''' with the minus image; cmdRight_Click reads only the Tag, so the image must stay in step with
    ''' it.
    ''' </summary>
    Private Sub cmdXPlusMinus_Click(sender As Object, e As RoutedEventArgs) Handles cmdXPlusMinus.Click

        If cmdXPlusMinus.Tag = "0" Then

            cmdXPlusMinus.Tag = "1"
            imgXPlusMinus.Source = New BitmapImage(New Uri("/jalvoLor;component/" & "Images/64-Plus.png", UriKind.RelativeOrAbsolute))

        Else

            cmdXPlusMinus.Tag = "0"
            imgXPlusMinus.Source = New BitmapImage(New Uri("/jalvoLor;component/" & "Images/64-Minus.png", UriKind.RelativeOrAbsolute))

        End If

    End Sub

    ''' <summary>
    ''' Same toggle for the Y sign, read by cmdRight_Click through cmdYPlusMinus.Tag.
    ''' </summary>
    Private Sub cmdYPlusMinus_Click(sender As Object, e As RoutedEventArgs) Handles cmdYPlusMinus.Click

        If cmdYPlusMinus.Tag = "0" Then

            cmdYPlusMinus.Tag = "1"
            imgYPlusMinus.Source = New BitmapImage(New Uri("/jalvoLor;component/" & "Images/64-Plus.png", UriKind.RelativeOrAbsolute))

        Else

            cmdYPlusMinus.Tag = "0"
            imgYPlusMinus.Source = New BitmapImage(New Uri("/jalvoLor;component/" & "Images/64-Minus.png", UriKind.RelativeOrAbsolute))

        End If

    End Sub

End Class
