' Implements a WPF window that lays out a rectangular grid of insertion points inside a Revit
' area. The area comes from three picked points or from the bounding box of a picked room or
' space. The result is written to shared variables: start point, spacing, start offsets, column
' and row counts, offset text and flags. One of several option buttons selects how spacing and
' edge offsets are derived, and its Checked handler swaps the preview image and the enabled
' inputs. Window geometry and the last grid parameters are read from an INI section on load and
' written back on every close. Both pick buttons set the corners pickPoint1 to pickPoint4 first
' and then call subcmdEinfuegen.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports TinINI

''' <summary>
''' Has no fields of its own; every input and result passes through shared variables that are not
''' members of this class, so their order of assignment matters to whoever reads them after the
''' window closes.
''' </summary>
Public Class ArrangeElementsWindow
    ''' <summary>
    ''' Opens the help page by joining strHilfeF1Pfad with the page name; any exception, such as a
    ''' missing file, is swallowed so the dialog keeps running.
    ''' </summary>
    Private Sub subHilfe(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' ToLower binds to the literal before the concatenation, so only the file name is
            ' lower-cased and the base path keeps its case.
            Process.Start(strHilfeF1Pfad & "MaskewpfTinSymbolAnreihen.htm".ToLower) 'Hilfe starten
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Input filter for integer fields: setting Handled to True discards the typed text, so a
    ''' character is accepted only when the helper finds no forbidden character.
    ''' </summary>
    Private Sub IsTextNumeric(sender As Object, e As TextCompositionEventArgs)
        e.Handled = IsTextNumeric(e.Text)
    End Sub
    ''' <summary>
    ''' Returns True when the text contains anything other than the digits 0 to 9, for example "5"
    ''' gives False (accepted) and "a" or "," gives True (blocked).
    ''' </summary>
    Private Shared Function IsTextNumeric(str As String) As Boolean
        ' Zulässige Zeichen werden festgelegt
        Dim reg = New Regex("[^0-9]")
        ' IsMatch finds a single forbidden character anywhere, so pasted multi-character text is
        ' blocked as a whole if any character fails.
        Return reg.IsMatch(str)
    End Function
    ''' <summary>
    ''' Same filter as IsTextNumeric, but for fields that may also take a decimal point.
    ''' </summary>
    Private Sub IsTextNumericDot(sender As Object, e As TextCompositionEventArgs)
        e.Handled = IsTextNumericDot(e.Text)
    End Sub
    ''' <summary>
    ''' The dot is allowed in addition to digits, so "2.5" passes while "2,5" is blocked at the
    ''' comma.
    ''' </summary>
    Private Shared Function IsTextNumericDot(str As String) As Boolean
        ' Zulässige Zeichen werden festgelegt
        Dim reg = New Regex("[^.0-9]")
        Return reg.IsMatch(str)
    End Function
    ''' <summary>
    ''' Runs on every close, whether from Cancel, an error path or the end of subcmdEinfuegen, and
    ''' stores window position, size and the three grid texts so the next Loaded can restore them.
    ''' </summary>
    Private Sub wpfTinPlanAnreihen_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        'Falls Fenster ohne Cmd geschlossen wird, ohne die Punkte zu setzen
        Dim ini As New clsINI ' Ini-Klasse instanzieren
        ini.subIniWertSchreiben(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Left", Me.Left)
        ini.subIniWertSchreiben(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Top", Me.Top)
        ini.subIniWertSchreiben(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Height", Me.Height)
        ini.subIniWertSchreiben(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Width", Me.Width)
        ini.subIniWertSchreiben(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Column", Me.txtSpaltenX.Text)
        ini.subIniWertSchreiben(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Row", Me.txtZeilenY.Text)
        ini.subIniWertSchreiben(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Offset", Me.txtVersatz.Text)
        ' The flag is raised on every close, including the close after a successful insert, so
        ' bolElAnreihenEinfuegen is the flag that marks an insert.
        bolElAnreihenCancel = True
    End Sub

    ''' <summary>
    ''' Restores window geometry clamped to the primary screen, restores the last column, row and
    ''' offset texts with defaults, and shows the last measured area size in millimetres.
    ''' </summary>
    Private Sub wpfTinPlanAnreihen_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim ini As New clsINI ' Ini-Klasse instanzieren
        ' When the preview image exists, all four distance fields start disabled, which matches
        ' the options that compute spacing on their own.
        If dwgShow IsNot Nothing Then 'Wichtig fürs Debuggen
            txtSymAbstandX.IsEnabled = False
            txtSymAbstandY.IsEnabled = False
            txtWandAbstandX.IsEnabled = False
            txtWandAbstandY.IsEnabled = False
        End If
        ' Both variant flags are cleared on every load, so subcmdEinfuegen is the only place that
        ' can set them for this run.
        bolElAnreihenSprinkler = False
        bolElAnreihenSprinklerSymbolAbstand = False
        'Auflösung einer Screen ermitteln
        Dim p As System.Windows.Forms.Screen = System.Windows.Forms.Screen.PrimaryScreen 'Hauptbildschirm verwenden
        Dim screenheight As Integer = p.Bounds.Height
        Dim screenwidth As Integer = p.Bounds.Width

        ' One Try covers all four geometry reads: an empty or non-numeric entry makes CInt throw,
        ' and every later read and clamp in the block is skipped, leaving the XAML defaults.
        Try
            ' Height and Width are clamped before Left and Top, because the position limits below
            ' depend on the final size.
            Me.Height = CInt(ini.funIniWertLesen(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Height"))
            If Me.Height > screenheight Then
                Me.Height = screenheight
            End If

            Me.Width = CInt(ini.funIniWertLesen(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Width"))
            If Me.Width > screenwidth Then
                Me.Width = screenwidth
            End If

            Me.Left = CInt(ini.funIniWertLesen(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Left"))
            ' A stored 0 becomes 20 and is written back at once, so a window saved at the exact
            ' left edge reopens slightly inset.
            If Me.Left = 0 Then
                Me.Left = 20
                ini.subIniWertSchreiben(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Left", Me.Left)
            End If
            ' Keeps the right edge on screen: with a 1920 wide screen, Width 400 and stored Left
            ' 1900, Left becomes 1520; the check that follows then stops negative values when the
            ' window is as wide as the screen.
            If Me.Left > screenwidth - Me.Width Then
                Me.Left = screenwidth - Me.Width
            End If
            If Me.Left < 0 Then
                Me.Left = 0
            End If
            Me.Top = CInt(ini.funIniWertLesen(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Top"))
            If Me.Top = 0 Then
                Me.Top = 20
                ini.subIniWertSchreiben(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Top", Me.Top)
            End If
            If Me.Top > screenheight - Me.Height Then
                Me.Top = screenheight - Me.Height
            End If
            If Me.Top < 0 Then
                Me.Top = 0
            End If
        Catch

        End Try
        'Letzte Parameter holen
        txtSpaltenX.Text = ini.funIniWertLesen(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Column")
        ' An empty INI entry falls back to 3 columns, 2 rows and offset 0.
        If txtSpaltenX.Text = "" Then
            txtSpaltenX.Text = "3"
        End If
        txtZeilenY.Text = ini.funIniWertLesen(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Row")
        If txtZeilenY.Text = "" Then
            txtZeilenY.Text = "2"
        End If
        txtVersatz.Text = ini.funIniWertLesen(strBrowserLokalINIPath, "PelleZaSymbolAnreihen", "Offset")
        If txtVersatz.Text = "" Then
            txtVersatz.Text = "0"
        End If
        ' Applies the language texts for this dialog, after the fields are filled and before the
        ' size labels are set.
        modSprache.subSprache("MaskewpfELAnreihen")


        ' These hold the edge lengths in millimetres from the last pick, or whatever earlier code
        ' left in them.
        txtPunktAbstandX.Text = dblELAnreihenAbstandX
        txtPunktAbstandY.Text = dblELAnreihenAbstandY
    End Sub

    ''' <summary>
    ''' Turns the picked rectangle and the chosen option into the grid in feet: spacing
    ''' dblAbstandX/Y, edge offsets dblELAnreihenAbstandXStart/YStart and start point
    ''' dblXStart/dblYStart. It then publishes them with the counts and closes the window.
    ''' pickPoint1 to 2 is the X edge and pickPoint2 to 3 the Y edge. The option blocks are separate
    ''' If statements, so each checked block overwrites earlier results; if none is checked, the
    ''' start point and spacing stay 0.
    ''' </summary>
    Private Sub subcmdEinfuegen()
        Dim dblAbstandX As Double
        Dim dblAbstandY As Double
        Dim strDistanceX As String
        Dim strDistanceY As String
        Dim strWandAbstandXStart As String
        Dim strWandAbstandYStart As String
        Dim dblXStart As Double
        Dim dblYStart As Double
        Dim ini As New TinINI.clsINI

        Dim myclsTinCommands As New clsTinCommands
        'Koordinaten des Startpunkts berechnen bei Auto-Abstand
        Dim pStartmitAbstand As Autodesk.Revit.DB.XYZ = Nothing
        bolElAnreihenSprinkler = False
        bolElAnreihenSprinklerSymbolAbstand = False
        ' Each cell is the edge length divided by the count and points sit in cell centres: a 10
        ' ft edge with 4 columns gives spacing 2.5 and start offset 1.25.
        If optAutoAbstand.IsChecked = True Then
            dblAbstandX = pickPoint1.DistanceTo(pickPoint2) / Val(txtSpaltenX.Text)
            dblAbstandY = pickPoint2.DistanceTo(pickPoint3) / Val(txtZeilenY.Text)
            dblELAnreihenAbstandXStart = dblAbstandX / 2
            dblELAnreihenAbstandYStart = dblAbstandY / 2
            ' p14Temp and p23Temp are stored in shared variables rather than locals, so their last
            ' values remain visible after this method ends.
            p14Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint1, pickPoint4, dblAbstandY / 2)
            p23Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint2, pickPoint3, dblAbstandY / 2)
            pStartmitAbstand = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, dblAbstandX / 2)
            dblXStart = pStartmitAbstand.X
            dblYStart = pStartmitAbstand.Y
        End If
        ' Same cell-centre math as the automatic spacing option; the only difference is that the
        ' sprinkler flag is set.
        If optVersetzt.IsChecked Then
            dblAbstandX = pickPoint1.DistanceTo(pickPoint2) / Val(txtSpaltenX.Text)
            dblAbstandY = pickPoint2.DistanceTo(pickPoint3) / Val(txtZeilenY.Text)
            dblELAnreihenAbstandXStart = dblAbstandX / 2
            dblELAnreihenAbstandYStart = dblAbstandY / 2
            p14Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint1, pickPoint4, dblAbstandY / 2)
            p23Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint2, pickPoint3, dblAbstandY / 2)
            pStartmitAbstand = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, dblAbstandX / 2)
            dblXStart = pStartmitAbstand.X
            dblYStart = pStartmitAbstand.Y
            ' The flag is cleared at the top of this method, so it is True only when this option
            ' is checked.
            bolElAnreihenSprinkler = True
        End If
        ' The spacing is typed by the user in millimetres and the grid is centred: start offset =
        ' (edge - (count - 1) * spacing) / 2.
        If optVersetztSymAbstand.IsChecked Then
            'Kontrolle, ob Felder ausgefüllt
            If txtSymAbstandX.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            If txtSymAbstandY.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            strDistanceX = txtSymAbstandX.Text
            strDistanceX = Replace(strDistanceX, ",", ".")
            dblAbstandX = Val(strDistanceX)
            ' Division by 304.8, the millimetres in a foot, converts the typed value to Revit's
            ' internal length unit.
            dblAbstandX = dblAbstandX / 304.8
            strDistanceY = txtSymAbstandY.Text
            strDistanceY = Replace(strDistanceY, ",", ".")
            dblAbstandY = Val(strDistanceY)
            dblAbstandY = dblAbstandY / 304.8
            ' Centring example: edge 10 ft, 3 columns, spacing 914.4 mm = 3 ft gives (10 - 2 * 3)
            ' / 2 = 2 ft at each side; if the grid is wider than the edge, the offset goes
            ' negative.
            dblELAnreihenAbstandXStart = (pickPoint1.DistanceTo(pickPoint2) - (Val(txtSpaltenX.Text.Trim) - 1) * dblAbstandX) / 2
            dblELAnreihenAbstandYStart = (pickPoint2.DistanceTo(pickPoint3) - (Val(txtZeilenY.Text.Trim) - 1) * dblAbstandY) / 2
            p14Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint1, pickPoint4, dblELAnreihenAbstandYStart)
            p23Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint2, pickPoint3, dblELAnreihenAbstandYStart)
            pStartmitAbstand = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, dblELAnreihenAbstandXStart)
            dblXStart = pStartmitAbstand.X
            dblYStart = pStartmitAbstand.Y
            bolElAnreihenSprinklerSymbolAbstand = True
        End If
        ' Splits each edge into count + 1 equal gaps so the edge distance equals the spacing: 10
        ' ft and 4 columns give 2 ft spacing and a first point at 2 ft.
        If optAbstandSymetrisch.IsChecked Then
            ' Val reads the leading number, so an empty or non-numeric count counts as 0 and the
            ' whole edge becomes one gap.
            dblAbstandX = pickPoint1.DistanceTo(pickPoint2) / (Val(txtSpaltenX.Text) + 1)
            dblAbstandY = pickPoint2.DistanceTo(pickPoint3) / (Val(txtZeilenY.Text) + 1)
            dblELAnreihenAbstandXStart = dblAbstandX
            dblELAnreihenAbstandYStart = dblAbstandY
            p14Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint1, pickPoint4, dblAbstandY)
            p23Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint2, pickPoint3, dblAbstandY)
            pStartmitAbstand = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, dblAbstandX)
            dblXStart = pStartmitAbstand.X
            dblYStart = pStartmitAbstand.Y
        End If
        ' Same calculation as the staggered variant with typed spacing, but without setting the
        ' variant flag.
        If optSymbolAbstand.IsChecked Then
            'Kontrolle, ob Felder ausgefüllt
            If txtSymAbstandX.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            If txtSymAbstandY.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            strDistanceX = txtSymAbstandX.Text
            strDistanceX = Replace(strDistanceX, ",", ".")
            dblAbstandX = Val(strDistanceX)
            dblAbstandX = dblAbstandX / 304.8
            strDistanceY = txtSymAbstandY.Text
            strDistanceY = Replace(strDistanceY, ",", ".")
            dblAbstandY = Val(strDistanceY)
            dblAbstandY = dblAbstandY / 304.8
            ' Val stops at the first character it cannot read, which is why commas are replaced
            ' with dots before the distances are parsed.
            dblELAnreihenAbstandXStart = (pickPoint1.DistanceTo(pickPoint2) - (Val(txtSpaltenX.Text.Trim) - 1) * dblAbstandX) / 2
            dblELAnreihenAbstandYStart = (pickPoint2.DistanceTo(pickPoint3) - (Val(txtZeilenY.Text.Trim) - 1) * dblAbstandY) / 2
            p14Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint1, pickPoint4, dblELAnreihenAbstandYStart)
            p23Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint2, pickPoint3, dblELAnreihenAbstandYStart)
            pStartmitAbstand = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, dblELAnreihenAbstandXStart)
            dblXStart = pStartmitAbstand.X
            dblYStart = pStartmitAbstand.Y
        End If
        ' The wall distance is typed in millimetres and fixed; the spacing fills the rest: (edge -
        ' 2 * wall) / (count - 1).
        If optWandAbstand.IsChecked Then
            'Kontrolle, ob Felder ausgefüllt
            If txtWandAbstandX.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            If txtWandAbstandY.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            ' Writes the normalised text back into the field, so the user sees the dot form after
            ' pressing a button.
            txtWandAbstandX.Text = Replace(txtWandAbstandX.Text, ",", ".")
            strWandAbstandXStart = (Val(txtWandAbstandX.Text) / 304.8).ToString
            dblELAnreihenAbstandXStart = Val(txtWandAbstandX.Text) / 304.8

            txtWandAbstandY.Text = Replace(txtWandAbstandY.Text, ",", ".")
            strWandAbstandYStart = (Val(txtWandAbstandY.Text) / 304.8).ToString
            dblELAnreihenAbstandYStart = Val(txtWandAbstandY.Text) / 304.8

            ' Example: edge 10 ft, wall 1 ft, 5 columns gives (10 - 2) / 4 = 2 ft; with 1 column
            ' the divisor is 0 and the Double result is infinite, not an exception.
            dblAbstandX = (pickPoint1.DistanceTo(pickPoint2) - dblELAnreihenAbstandXStart * 2) / (Val(txtSpaltenX.Text.Trim) - 1)
            dblAbstandY = (pickPoint2.DistanceTo(pickPoint3) - dblELAnreihenAbstandYStart * 2) / (Val(txtZeilenY.Text.Trim) - 1)
            p14Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint1, pickPoint4, dblELAnreihenAbstandYStart)
            p23Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint2, pickPoint3, dblELAnreihenAbstandYStart)
            pStartmitAbstand = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, dblELAnreihenAbstandXStart)
            dblXStart = pStartmitAbstand.X
            dblYStart = pStartmitAbstand.Y
        End If
        ' Both spacing and wall distance are taken as typed; the counts come from the column and
        ' row fields, so the grid can end before or beyond the far wall.
        If optSymWandAbstand.IsChecked Then
            'Kontrolle, ob Felder ausgefüllt
            If txtWandAbstandX.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            If txtWandAbstandY.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            If txtSymAbstandX.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            If txtSymAbstandY.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            If txtVersatz.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            strDistanceX = (Val(txtSymAbstandX.Text.Trim) / 304.8).ToString
            strDistanceY = (Val(txtSymAbstandY.Text.Trim) / 304.8).ToString
            strWandAbstandXStart = (Val(txtWandAbstandX.Text.Trim) / 304.8).ToString
            strWandAbstandYStart = (Val(txtWandAbstandY.Text.Trim) / 304.8).ToString
            ' The Double values use the trimmed, comma-normalised text; these are the values that
            ' reach the shared results.
            dblELAnreihenAbstandXStart = Val(Replace(txtWandAbstandX.Text.Trim, ",", ".")) / 304.8
            dblELAnreihenAbstandYStart = Val(Replace(txtWandAbstandY.Text.Trim, ",", ".")) / 304.8
            dblAbstandX = Val(Replace(txtSymAbstandX.Text.Trim, ",", ".")) / 304.8
            dblAbstandY = Val(Replace(txtSymAbstandY.Text.Trim, ",", ".")) / 304.8
            p14Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint1, pickPoint4, dblELAnreihenAbstandYStart)
            p23Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint2, pickPoint3, dblELAnreihenAbstandYStart)
            pStartmitAbstand = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, dblELAnreihenAbstandXStart)
            dblXStart = pStartmitAbstand.X
            dblYStart = pStartmitAbstand.Y
        End If
        ' Computes the counts from wall distance and minimum spacing, widening the spacing so the
        ' last point lands exactly at the far wall distance.
        If optAutoAnzahl.IsChecked Then
            'Kontrolle, ob Felder ausgefüllt
            If txtWandAbstandX.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            If txtWandAbstandY.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            If txtSymAbstandX.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            If txtSymAbstandY.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            If txtVersatz.Text = "" Then
                MsgBox(strDialog8)
                Exit Sub
            End If
            ' All lengths here are in feet: typed millimetres are divided by 304.8, and room sizes
            ' come straight from the picked points.
            Dim dblRaumXMax As Double = 0
            Dim dblRaumYMax As Double = 0
            Dim dblZeileMaxX As Double = 0
            Dim dblZeileMaxY As Double = 0
            Dim dblSymAbstandX As Double = Val(Replace(txtSymAbstandX.Text.Trim, ",", ".")) / 304.8
            Dim dblSymAbstandY As Double = Val(Replace(txtSymAbstandY.Text.Trim, ",", ".")) / 304.8
            Dim dblWandAbstandX As Double = Val(Replace(txtWandAbstandX.Text.Trim, ",", ".")) / 304.8
            Dim dblWandAbstandY As Double = Val(Replace(txtWandAbstandY.Text.Trim, ",", ".")) / 304.8
            Dim dblRaumX As Double = pickPoint1.DistanceTo(pickPoint2)
            Dim dblRaumY As Double = pickPoint2.DistanceTo(pickPoint3)
            Try
                ' Usable length over spacing gives how many gaps fit; Fix drops the fraction to
                ' whole gaps.
                dblRaumXMax = (dblRaumX - dblWandAbstandX * 2) / dblSymAbstandX
                dblZeileMaxX = Fix(dblRaumXMax) 'gesamter Integerwert
                ' With a fractional result the leftover length is shared among the whole gaps:
                ' edge 10, wall 1, spacing 3 gives 8 / 3 = 2.67, 2 gaps, rest (8 - 6) / 2 = 1,
                ' spacing 4 and 3 columns at 1, 5 and 9.
                If dblZeileMaxX < dblRaumXMax Then
                    'echt größer
                    Dim dblAbstandRest As Double = (dblRaumX - dblWandAbstandX * 2 - dblZeileMaxX * dblSymAbstandX) / dblZeileMaxX
                    dblSymAbstandX = dblSymAbstandX + dblAbstandRest
                    txtSpaltenX.Text = dblZeileMaxX + 1
                Else
                    'nur aufgerundet
                    txtSpaltenX.Text = (dblZeileMaxX + 1)
                End If
            Catch ex As Exception
                ' If the calculation throws, the column count becomes "0"; the row block handles
                ' failures the same way, so one axis can fail without affecting the other.
                txtSpaltenX.Text = "0"
            End Try
            Try
                dblRaumYMax = (dblRaumY - dblWandAbstandY * 2) / dblSymAbstandY
                dblZeileMaxY = Fix(dblRaumYMax) 'gesamter Integerwert
                If dblZeileMaxY < dblRaumYMax Then
                    'echt größer
                    Dim dblAbstandRest As Double = (dblRaumY - dblWandAbstandY * 2 - dblZeileMaxY * dblSymAbstandY) / dblZeileMaxY
                    dblSymAbstandY = dblSymAbstandY + dblAbstandRest
                    txtZeilenY.Text = (dblZeileMaxY + 1)
                Else
                    'nur aufgerundet
                    txtZeilenY.Text = (dblZeileMaxY + 1)
                End If
            Catch ex As Exception
                txtZeilenY.Text = "0"
            End Try
            ' The widened spacings are published, while the start offsets are exactly the typed
            ' wall distances.
            dblAbstandX = dblSymAbstandX
            dblAbstandY = dblSymAbstandY
            dblELAnreihenAbstandXStart = dblWandAbstandX
            dblELAnreihenAbstandYStart = dblWandAbstandY
            p14Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint1, pickPoint4, dblELAnreihenAbstandYStart)
            p23Temp = myclsTinCommands.funEndPunktausPunktPunktDistance(pickPoint2, pickPoint3, dblELAnreihenAbstandYStart)
            pStartmitAbstand = myclsTinCommands.funEndPunktausPunktPunktDistance(p14Temp, p23Temp, dblELAnreihenAbstandXStart)
            dblXStart = pStartmitAbstand.X
            dblYStart = pStartmitAbstand.Y
        End If
        ' Counts and offset are published as trimmed text, so the reader gets the values this
        ' method may have overwritten.
        strELAnreihenSpalteX = txtSpaltenX.Text.Trim
        strELAnreihenVersatz = txtVersatz.Text.Trim
        dblELAnreihenXStart = dblXStart
        dblELAnreihenYStart = dblYStart
        dblELAnreihenAbstandX = dblAbstandX
        dblELAnreihenAbstandY = dblAbstandY
        strELAnreihenZeileY = txtZeilenY.Text.Trim
        ' Setting the insert flag before Close matters because Closing always raises the cancel
        ' flag as well.
        bolElAnreihenEinfuegen = True
        Me.Close()
    End Sub


    ''' <summary>
    ''' Each option handler swaps the preview image and enables only the fields its branch in
    ''' subcmdEinfuegen reads; when the image control is not yet available it does nothing.
    ''' </summary>
    Private Sub optVersetzt_Checked(sender As Object, e As RoutedEventArgs) Handles optVersetzt.Checked
        If dwgShow Is Nothing Then
            Exit Sub 'Wichtig fürs Debuggen
        End If
        ' The pack URI loads the preview from the jalvoLor assembly resources; a missing image
        ' raises an error when the handler runs.
        dwgShow.Source = New BitmapImage(New Uri("/jalvoLor;component/Images/500-Anreihen-Versetzt.png", UriKind.RelativeOrAbsolute))
        txtSpaltenX.Visibility = Windows.Visibility.Visible
        txtZeilenY.Visibility = Windows.Visibility.Visible
        txtSymAbstandX.IsEnabled = False
        txtSymAbstandY.IsEnabled = False
        txtWandAbstandX.IsEnabled = False
        txtWandAbstandY.IsEnabled = False
        lblSymAbstandUn.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub optVersetztSymAbstand_Checked(sender As Object, e As RoutedEventArgs) Handles optVersetztSymAbstand.Checked
        If dwgShow Is Nothing Then
            Exit Sub 'Wichtig fürs Debuggen
        End If
        dwgShow.Source = New BitmapImage(New Uri("/jalvoLor;component/Images/500-Anreihen-VersetztSymbol.png", UriKind.RelativeOrAbsolute))
        txtSpaltenX.Visibility = Windows.Visibility.Visible
        txtZeilenY.Visibility = Windows.Visibility.Visible
        txtSymAbstandX.IsEnabled = True
        txtSymAbstandY.IsEnabled = True
        txtWandAbstandX.IsEnabled = False
        txtWandAbstandY.IsEnabled = False
        lblSymAbstandUn.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub optAutoAbstand_Checked(sender As Object, e As RoutedEventArgs) Handles optAutoAbstand.Checked
        If dwgShow Is Nothing Then
            Exit Sub 'Wichtig fürs Debuggen
        End If
        dwgShow.Source = New BitmapImage(New Uri("/jalvoLor;component/Images/500-Anreihen-Auto.png", UriKind.RelativeOrAbsolute))
        txtSpaltenX.Visibility = Windows.Visibility.Visible
        txtZeilenY.Visibility = Windows.Visibility.Visible
        txtSymAbstandX.IsEnabled = False
        txtSymAbstandY.IsEnabled = False
        txtWandAbstandX.IsEnabled = False
        txtWandAbstandY.IsEnabled = False
        lblSymAbstandUn.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub optAbstandSymetrisch_Checked(sender As Object, e As RoutedEventArgs) Handles optAbstandSymetrisch.Checked
        If dwgShow Is Nothing Then
            Exit Sub 'Wichtig fürs Debuggen
        End If
        dwgShow.Source = New BitmapImage(New Uri("/jalvoLor;component/Images/500-Anreihen-AutoSym.png", UriKind.RelativeOrAbsolute))
        txtSpaltenX.Visibility = Windows.Visibility.Visible
        txtZeilenY.Visibility = Windows.Visibility.Visible
        txtSymAbstandX.IsEnabled = False
        txtSymAbstandY.IsEnabled = False
        txtWandAbstandX.IsEnabled = False
        txtWandAbstandY.IsEnabled = False
        lblSymAbstandUn.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub optSymbolAbstand_Checked(sender As Object, e As RoutedEventArgs) Handles optSymbolAbstand.Checked
        If dwgShow Is Nothing Then
            Exit Sub 'Wichtig fürs Debuggen
        End If
        dwgShow.Source = New BitmapImage(New Uri("/jalvoLor;component/Images/500-Anreihen-SymAbstand.png", UriKind.RelativeOrAbsolute))
        txtSpaltenX.Visibility = Windows.Visibility.Visible
        txtZeilenY.Visibility = Windows.Visibility.Visible
        txtSymAbstandX.IsEnabled = True
        txtSymAbstandY.IsEnabled = True
        txtWandAbstandX.IsEnabled = False
        txtWandAbstandY.IsEnabled = False
        lblSymAbstandUn.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub optWandAbstand_Checked(sender As Object, e As RoutedEventArgs) Handles optWandAbstand.Checked
        If dwgShow Is Nothing Then
            Exit Sub 'Wichtig fürs Debuggen
        End If
        dwgShow.Source = New BitmapImage(New Uri("/jalvoLor;component/Images/500-Anreihen-WandAbstand.png", UriKind.RelativeOrAbsolute))
        txtSpaltenX.Visibility = Windows.Visibility.Visible
        txtZeilenY.Visibility = Windows.Visibility.Visible
        txtSymAbstandX.IsEnabled = False
        txtSymAbstandY.IsEnabled = False
        txtWandAbstandX.IsEnabled = True
        txtWandAbstandY.IsEnabled = True
        lblSymAbstandUn.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub optSymWandAbstand_Checked(sender As Object, e As RoutedEventArgs) Handles optSymWandAbstand.Checked
        If dwgShow Is Nothing Then
            Exit Sub 'Wichtig fürs Debuggen
        End If
        dwgShow.Source = New BitmapImage(New Uri("/jalvoLor;component/Images/500-Anreihen-SymUWandAbstand.png", UriKind.RelativeOrAbsolute))
        txtSpaltenX.Visibility = Windows.Visibility.Visible
        txtZeilenY.Visibility = Windows.Visibility.Visible
        txtSymAbstandX.IsEnabled = True
        txtSymAbstandY.IsEnabled = True
        txtWandAbstandX.IsEnabled = True
        txtWandAbstandY.IsEnabled = True
        lblSymAbstandUn.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Uses the same preview as the mode with both spacing and wall distance, because both inputs
    ''' are required here too.
    ''' </summary>
    Private Sub optAutoAnzahl_Checked(sender As Object, e As RoutedEventArgs) Handles optAutoAnzahl.Checked
        If dwgShow Is Nothing Then
            Exit Sub 'Wichtig fürs Debuggen
        End If
        dwgShow.Source = New BitmapImage(New Uri("/jalvoLor;component/Images/500-Anreihen-SymUWandAbstand.png", UriKind.RelativeOrAbsolute))
        ' Column and row boxes are hidden because subcmdEinfuegen computes the counts itself and
        ' writes them back into these boxes.
        txtSpaltenX.Visibility = Windows.Visibility.Hidden
        txtZeilenY.Visibility = Windows.Visibility.Hidden
        txtSymAbstandX.IsEnabled = True
        txtSymAbstandY.IsEnabled = True
        txtWandAbstandX.IsEnabled = True
        txtWandAbstandY.IsEnabled = True
        lblSymAbstandUn.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Validates the count fields, lets the user pick three corners in Revit, derives the fourth,
    ''' and continues straight into subcmdEinfuegen.
    ''' </summary>
    Private Sub cmdNewPoints_Click(sender As Object, e As RoutedEventArgs) Handles cmdNewPoints.Click
        'Kontrolle, ob Felder ausgefüllt
        If txtZeilenY.Text = "" Then
            MsgBox(strDialog8)
            Exit Sub
        End If
        If txtSpaltenX.Text = "" Then
            MsgBox(strDialog8)
            Exit Sub
        End If

        ' Commas become dots so the Val calls in subcmdEinfuegen read "2,5" as 2.5 instead of
        ' stopping at 2.
        txtSpaltenX.Text = Replace(txtSpaltenX.Text, ",", ".")
        txtZeilenY.Text = Replace(txtZeilenY.Text, ",", ".")

        ' The window is hidden rather than closed so the user can click in the Revit view, and the
        ' dialog state survives the pick.
        Me.Visibility = Windows.Visibility.Hidden
        Try
            pickPoint1 = rap_UiDocument.Selection.PickPoint("Please pick first point for area")
            ' Coordinates are rounded to four decimals and Z is set to 0, so every distance later
            ' is measured in plan only.
            pickPoint1 = New XYZ(Math.Round(pickPoint1.X, 4), Math.Round(pickPoint1.Y, 4), 0)
            pickPoint2 = rap_UiDocument.Selection.PickPoint("Please pick second point for area")
            pickPoint2 = New XYZ(Math.Round(pickPoint2.X, 4), Math.Round(pickPoint2.Y, 4), 0)
            pickPoint3 = rap_UiDocument.Selection.PickPoint("Please pick third point for area")
            pickPoint3 = New XYZ(Math.Round(pickPoint3.X, 4), Math.Round(pickPoint3.Y, 4), 0)
            ' The fourth corner is derived from the first three with the length of edge 2 to 3, so
            ' the user needs only three clicks.
            pickPoint4 = myclsTinCommands.funEndPunktausPunkundWinkelvonPunktPunktundDistance(pickPoint1, pickPoint2, pickPoint3, pickPoint2.DistanceTo(pickPoint3))
            pickPoint4 = New XYZ(Math.Round(pickPoint4.X, 4), Math.Round(pickPoint4.Y, 4), 0)
            'Abstand anzeigen
            dblELAnreihenAbstandX = Math.Round(pickPoint1.DistanceTo(pickPoint2) * 304.8, 4)
            dblELAnreihenAbstandY = Math.Round(pickPoint2.DistanceTo(pickPoint3) * 304.8, 4)
        Catch ex As Exception
            MsgBox(ex.Message)
            bolElAnreihenPunktSelect = True
            Me.Close()
            Exit Sub
        End Try

        'Weiter gehts
        subcmdEinfuegen()

    End Sub

    ''' <summary>
    ''' Takes the area from a picked room or space: its bounding box gives corners 1 and 3, and its
    ''' boundary lines give corner 2.
    ''' </summary>
    Private Sub cmdNewRoom_Click(sender As Object, e As RoutedEventArgs) Handles cmdNewRoom.Click
        'alle Punkte löschen
        pickPoint1 = Nothing
        pickPoint2 = Nothing
        pickPoint3 = Nothing
        pickPoint4 = Nothing
        Dim myRoom = Nothing
        Me.Visibility = Windows.Visibility.Hidden
        Dim ReferenceElement As Reference = Nothing
        Try
            ReferenceElement = rap_UiDocument.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element, New RoomSelectionFilter, "Please select a room")
        Catch ex As Exception
            ' Cancelling the room pick throws, and this path ends the dialog the same way as a
            ' failed point pick.
            bolElAnreihenPunktSelect = True
            Me.Close()
            Exit Sub
        End Try
        Try
            ' Elements that are not a Room are cast to Space; if that cast fails, the exception is
            ' swallowed and myRoom stays Nothing.
            If TypeOf (rap_UiDocument.Document.GetElement(ReferenceElement.ElementId)) Is Autodesk.Revit.DB.Architecture.Room Then

                myRoom = CType(rap_UiDocument.Document.GetElement(ReferenceElement.ElementId), Autodesk.Revit.DB.Architecture.Room)
            Else
                myRoom = CType(rap_UiDocument.Document.GetElement(ReferenceElement.ElementId), Autodesk.Revit.DB.Mechanical.Space)
            End If
        Catch ex As Exception
        End Try
        If myRoom IsNot Nothing Then
            ' myRoom is typed Object, so BoundingBox and GetBoundarySegments are resolved by late
            ' binding on the actual Room or Space.
            Dim pBox As Autodesk.Revit.DB.BoundingBoxXYZ = myRoom.BoundingBox(rap_UiDocument.ActiveView)
            ' pickPoint1 is the minimum corner and pickPoint3 the maximum corner of the box, i.e.
            ' opposite corners of the area.
            pickPoint1 = New XYZ(Math.Round(pBox.Min.X, 4), Math.Round(pBox.Min.Y, 4), 0)
            pickPoint3 = New XYZ(Math.Round(pBox.Max.X, 4), Math.Round(pBox.Max.Y, 4), 0)
            ' Walks every boundary loop looking for a straight segment whose start matches
            ' pickPoint1; its end becomes pickPoint2, for example a line from (0,0) to (10,0)
            ' gives pickPoint2 = (10,0).
            Dim boundaryList As IList(Of IList(Of BoundarySegment)) = myRoom.GetBoundarySegments(New Autodesk.Revit.DB.SpatialElementBoundaryOptions)
            If Not boundaryList Is Nothing Then
                For Each myBoundarySegments In boundaryList
                    For Each SingleEdgePt In myBoundarySegments
                        Dim singleCurve As Autodesk.Revit.DB.Curve = SingleEdgePt.GetCurve
                        'Kontrolle, ob Line
                        If TypeOf singleCurve Is Autodesk.Revit.DB.Line Then
                            Dim LinepointListTotal As New List(Of Autodesk.Revit.DB.XYZ)
                            ' For a Line, Tessellate yields its two end points, so the loop to
                            ' Count - 2 checks only the start point.
                            LinepointListTotal = singleCurve.Tessellate
                            Dim Count As Integer = LinepointListTotal.Count
                            Dim i As Integer = 0
                            For i = 0 To Count - 2
                                ' Once pickPoint2 is found, this test stops later segments from
                                ' replacing it; Exit For leaves only the innermost loop.
                                If pickPoint2 Is Nothing Then
                                    If Math.Round(pickPoint1.X, 4) = Math.Round(LinepointListTotal(i).X, 4) Then
                                        If Math.Round(pickPoint1.Y, 4) = Math.Round(LinepointListTotal(i).Y, 4) Then
                                            pickPoint2 = New XYZ(Math.Round(LinepointListTotal(i + 1).X, 4), Math.Round(LinepointListTotal(i + 1).Y, 4), 0)
                                            Exit For
                                        End If
                                    End If
                                End If

                            Next
                        End If
                    Next
                Next

                ' If the minimum corner is not the start of a straight boundary line, pickPoint2
                ' stays Nothing and the else branch reports it and closes.
                If pickPoint1 IsNot Nothing And pickPoint2 IsNot Nothing And pickPoint3 IsNot Nothing Then
                    pickPoint4 = myclsTinCommands.funEndPunktausPunkundWinkelvonPunktPunktundDistance(pickPoint1, pickPoint2, pickPoint3, pickPoint2.DistanceTo(pickPoint3))
                    pickPoint4 = New XYZ(Math.Round(pickPoint4.X, 4), Math.Round(pickPoint4.Y, 4), 0)
                    'Abstand anzeigen
                    dblELAnreihenAbstandX = Math.Round(pickPoint1.DistanceTo(pickPoint2) * 304.8, 4)
                    dblELAnreihenAbstandY = Math.Round(pickPoint2.DistanceTo(pickPoint3) * 304.8, 4)
                Else
                    ' strDialog22 is shown when no edge could be found from the room outline.
                    MsgBox(strDialog22)
                    bolElAnreihenPunktSelect = True
                    Me.Close()
                    Exit Sub
                End If
            End If
        End If
        'Weiter gehts
        subcmdEinfuegen()
    End Sub

    ''' <summary>
    ''' Closing triggers the Closing handler, which saves the current inputs and raises the cancel
    ''' flag.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
End Class
