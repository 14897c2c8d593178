' Builds, from a list of strings whose first two characters form a number, the tooltips of six
' ribbon list buttons and six matching string arrays, one pair per category (Alle, Ar, Hz, Lu, Sa,
' Elektro). Each qualifying entry is routed by the value of its two-character prefix to one of ten
' bands. For each category, a flag in section TabConfig of the INI file at strBrowserLokalINIPath
' decides whether that band belongs to the category. The method first clears the tooltips and
' calls subTypBauListenLeeren, then fills tooltips and arrays together so that each tooltip line
' matches an array element in the same order. Any exception ends the whole pass with a message
' box.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.Creation
Imports Autodesk.Revit.UI
Imports System.Security.Policy
Imports Autodesk.Revit.DB

Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' The entries are only read, never changed, and the result is purely side effects on the
    ''' tooltips and the arrayTypBauList arrays. An empty list leaves every tooltip empty and runs
    ''' no ReDim, so the arrays stay exactly as subTypBauListenLeeren leaves them. Calling the
    ''' method again rebuilds everything from the start, because the tooltips and counters are reset
    ''' at the top.
    ''' </summary>
    Public Sub subBauteileTooltipErstellenOld(list As List(Of String))

        ' One clsINI instance is reused for every lookup in the loop. Each call names the file,
        ' the section TabConfig and a key, so a single entry in a numbered band costs six INI
        ' reads and an entry in Case Else costs one.
        Dim clsini As New clsINI

        ' The Try covers the whole pass. A failure in an INI read, in the run-time conversion of
        ' its result, or on a Nothing entry in list (z.Length throws) jumps to the Catch. The
        ' remaining entries are then skipped, and the tooltips and arrays hold only the entries
        ' handled before the failure.
        Try
            'Tooltip zurücksetzen-------------------------------------------------------------------------------------------------------------------------
            ribAlleBauteilliste.ToolTip = ""
            ' Every tooltip must start as the empty string, because the loop decides between
            ' assigning and appending by comparing the tooltip with "". Text left over from an
            ' earlier call would otherwise get the new lines appended after it.
            ribArBauteilliste.ToolTip = ""
            ribHzBauteilliste.ToolTip = ""
            ribLuBauteilliste.ToolTip = ""
            ribSaBauteilliste.ToolTip = ""
            ' The Gas tooltip is cleared like the others, but no branch below writes to it or to a
            ' Gas array, so it stays empty after this method.
            ribGasBauteilliste.ToolTip = ""
            ribElektroBauteilliste.ToolTip = ""


            ' This call comes before the counters start at zero. ReDim Preserve below sizes each
            ' array to exactly counter+1 elements, so a category's first hit cuts its array back
            ' to one element and earlier contents vanish. A category that receives no entry keeps
            ' whatever state this call leaves it in.
            subTypBauListenLeeren()


            ' Each counter holds the number of entries stored so far in its category, which is
            ' also the next free index of that category's array. For example, after two Hz hits
            ' intZaehlerHz is 2 and arrayTypBauListHz has indices 0 and 1.
            Dim intZaehlerAlle As Integer = 0
            Dim intZaehlerAr As Integer = 0
            Dim intZaehlerHz As Integer = 0
            Dim intZaehlerLu As Integer = 0
            Dim intZaehlerSa As Integer = 0
            Dim intZaehlerGa As Integer = 0
            Dim intZaehlerEl As Integer = 0

            ' Entries are handled in list order, so within each category the tooltip lines and
            ' array elements keep the input order. One entry can land in several categories at
            ' once when several flags of its band are set.
            For Each z As String In list

                ' Entries of length 0 to 2 are skipped entirely. For example, "12" on its own is
                ' ignored even though it is numeric. Only strings with at least one character
                ' after the two-character prefix go on.
                If z.Length > 2 Then    '1 bis 2-Stellen (10er-Bereich, 100er-Bereich)

                    ' z.Remove(2) keeps the first two characters. IsNumeric accepts forms such as
                    ' "05", "7 " with a trailing space, or "-3". A prefix such as "A1" fails, and
                    ' the entry is dropped without any message.
                    If IsNumeric(z.Remove(2)) Then
                        ' CInt converts the same two characters, and the resulting value picks the
                        ' band. For example, "37 Wand" gives 37, which selects Case 30 To 39 with
                        ' keys ending in 3. Values 0 to 99 hit one of the ten numbered bands;
                        ' anything else falls to Case Else.
                        Select Case CInt(z.Remove(2))
                            ' This band covers the prefixes 00 to 09 and single digits followed by
                            ' a space, e.g. "05 Tür" or "5 Tür". Every flag key in this band ends
                            ' in 0.
                            Case 0 To 9  '10er-Bereich
                                ' Every block below follows the same pattern: an INI flag decides
                                ' whether z joins that category. With Option Strict Off, the
                                ' lookup result is converted to a truth value at run time, and a
                                ' result that cannot be converted throws into the Catch.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle0") Then
                                    ' The first entry replaces the empty tooltip, so the text does
                                    ' not begin with a blank line. Later entries are appended
                                    ' after vbNewLine, so "05 A" followed by "07 B" gives two
                                    ' lines.
                                    If ribAlleBauteilliste.ToolTip = "" Then
                                        ribAlleBauteilliste.ToolTip = z
                                    Else
                                        ribAlleBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ' ReDim Preserve enlarges the array to intZaehlerAlle+1
                                    ' elements while keeping the existing ones, which frees the
                                    ' slot at index intZaehlerAlle. With no entries so far, it
                                    ' creates a one-element array. Each growth allocates and
                                    ' copies the array, so n entries cost n reallocations.
                                    ReDim Preserve arrayTypBauListAlle(intZaehlerAlle)
                                    arrayTypBauListAlle(intZaehlerAlle) = z
                                    ' Incrementing after the store keeps the counter equal to the
                                    ' element count, which the next ReDim Preserve relies on to
                                    ' size the array.
                                    intZaehlerAlle += 1
                                End If
                                ' The Ar flag is checked independently of the Alle flag, so z may
                                ' appear in both lists. The same holds for every later flag in
                                ' this band.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar0") Then
                                    If ribArBauteilliste.ToolTip = "" Then
                                        ribArBauteilliste.ToolTip = z
                                    Else
                                        ribArBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ' The Ar array grows with its own counter, so its indices are
                                    ' unrelated to those of the Alle array. For example, with
                                    ' Alle0 on and Ar0 off for the first entry, that entry is Alle
                                    ' index 0 and never enters Ar.
                                    ReDim Preserve arrayTypBauListAr(intZaehlerAr)
                                    arrayTypBauListAr(intZaehlerAr) = z
                                    intZaehlerAr += 1
                                End If
                                ' The heating list is gated by key Hz0 and fills ribHzBauteilliste
                                ' and arrayTypBauListHz with the same assign-or-append rule.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz0") Then
                                    If ribHzBauteilliste.ToolTip = "" Then
                                        ribHzBauteilliste.ToolTip = z
                                    Else
                                        ribHzBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListHz(intZaehlerHz)
                                    arrayTypBauListHz(intZaehlerHz) = z
                                    intZaehlerHz += 1
                                End If
                                ' The Lu list follows the identical pattern with key Lu0. Its
                                ' tooltip and array stay in step, because both are written inside
                                ' the same If.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu0") Then
                                    If ribLuBauteilliste.ToolTip = "" Then
                                        ribLuBauteilliste.ToolTip = z
                                    Else
                                        ribLuBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListLu(intZaehlerLu)
                                    arrayTypBauListLu(intZaehlerLu) = z
                                    intZaehlerLu += 1
                                End If
                                ' The Sa list uses key Sa0. A false or missing flag simply skips
                                ' the block, and no counter changes.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa0") Then
                                    If ribSaBauteilliste.ToolTip = "" Then
                                        ribSaBauteilliste.ToolTip = z
                                    Else
                                        ribSaBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListSa(intZaehlerSa)
                                    arrayTypBauListSa(intZaehlerSa) = z
                                    intZaehlerSa += 1
                                End If
                                ' The Elektro category uses keys beginning with El and the button
                                ' ribElektroBauteilliste. Its counter and array follow the same
                                ' stored-count rule as the other categories.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El0") Then
                                    If ribElektroBauteilliste.ToolTip = "" Then
                                        ribElektroBauteilliste.ToolTip = z
                                    Else
                                        ribElektroBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListEl(intZaehlerEl)
                                    arrayTypBauListEl(intZaehlerEl) = z
                                    intZaehlerEl += 1
                                End If

                            ' This band takes the prefixes 10 to 19, e.g. "14 Fenster", and every
                            ' key ends in 1. The six blocks repeat the 0 to 9 band with only the
                            ' key suffix changed. A change to the logic of one band therefore has
                            ' to be repeated in every band.
                            Case 10 To 19 '20er-Bereich

                                ' If Alle1 and Ar1 are both set, "14 Fenster" becomes a line in
                                ' both tooltips and an element in both arrays, each at that list's
                                ' own next index.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle1") Then
                                    If ribAlleBauteilliste.ToolTip = "" Then
                                        ribAlleBauteilliste.ToolTip = z
                                    Else
                                        ' Appending keeps the bands interleaved in input order: a
                                        ' "05" entry followed by a "14" entry shows in that order,
                                        ' whether or not the list was sorted.
                                        ribAlleBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAlle(intZaehlerAlle)
                                    arrayTypBauListAlle(intZaehlerAlle) = z
                                    intZaehlerAlle += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar1") Then
                                    If ribArBauteilliste.ToolTip = "" Then
                                        ribArBauteilliste.ToolTip = z
                                    Else
                                        ribArBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ' If Ar already holds three entries from the 0 to 9 band, this
                                    ' ReDim Preserve makes indices 0 to 3, the entry goes to index
                                    ' 3 and the counter becomes 4.
                                    ReDim Preserve arrayTypBauListAr(intZaehlerAr)
                                    arrayTypBauListAr(intZaehlerAr) = z
                                    intZaehlerAr += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz1") Then
                                    If ribHzBauteilliste.ToolTip = "" Then
                                        ribHzBauteilliste.ToolTip = z
                                    Else
                                        ribHzBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListHz(intZaehlerHz)
                                    arrayTypBauListHz(intZaehlerHz) = z
                                    intZaehlerHz += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu1") Then
                                    If ribLuBauteilliste.ToolTip = "" Then
                                        ribLuBauteilliste.ToolTip = z
                                    Else
                                        ribLuBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListLu(intZaehlerLu)
                                    arrayTypBauListLu(intZaehlerLu) = z
                                    intZaehlerLu += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa1") Then
                                    If ribSaBauteilliste.ToolTip = "" Then
                                        ribSaBauteilliste.ToolTip = z
                                    Else
                                        ribSaBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListSa(intZaehlerSa)
                                    arrayTypBauListSa(intZaehlerSa) = z
                                    intZaehlerSa += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El1") Then
                                    If ribElektroBauteilliste.ToolTip = "" Then
                                        ribElektroBauteilliste.ToolTip = z
                                    Else
                                        ribElektroBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListEl(intZaehlerEl)
                                    arrayTypBauListEl(intZaehlerEl) = z
                                    intZaehlerEl += 1
                                End If

                            ' This band takes the prefixes 20 to 29, and every key ends in 2. For
                            ' example, "23 X" with only Hz2 set is added to the Hz list alone, and
                            ' the other five lists are untouched.
                            Case 20 To 29 ' 30er-Bereich       
                                ' The Alle category has its own flag in each band, so the Alle
                                ' list can exclude whole bands and need not contain every entry.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle2") Then
                                    If ribAlleBauteilliste.ToolTip = "" Then
                                        ribAlleBauteilliste.ToolTip = z
                                    Else
                                        ribAlleBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAlle(intZaehlerAlle)
                                    arrayTypBauListAlle(intZaehlerAlle) = z
                                    intZaehlerAlle += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar2") Then
                                    If ribArBauteilliste.ToolTip = "" Then
                                        ribArBauteilliste.ToolTip = z
                                    Else
                                        ribArBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAr(intZaehlerAr)
                                    arrayTypBauListAr(intZaehlerAr) = z
                                    intZaehlerAr += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz2") Then
                                    If ribHzBauteilliste.ToolTip = "" Then
                                        ribHzBauteilliste.ToolTip = z
                                    Else
                                        ribHzBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ' Suppose Hz already holds two entries: intZaehlerHz is 2,
                                    ' ReDim Preserve makes indices 0 to 2, "23 X" goes to index 2
                                    ' and the counter becomes 3.
                                    ReDim Preserve arrayTypBauListHz(intZaehlerHz)
                                    arrayTypBauListHz(intZaehlerHz) = z
                                    intZaehlerHz += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu2") Then
                                    If ribLuBauteilliste.ToolTip = "" Then
                                        ribLuBauteilliste.ToolTip = z
                                    Else
                                        ribLuBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListLu(intZaehlerLu)
                                    arrayTypBauListLu(intZaehlerLu) = z
                                    intZaehlerLu += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa2") Then
                                    If ribSaBauteilliste.ToolTip = "" Then
                                        ribSaBauteilliste.ToolTip = z
                                    Else
                                        ribSaBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListSa(intZaehlerSa)
                                    arrayTypBauListSa(intZaehlerSa) = z
                                    intZaehlerSa += 1
                                End If
                                ' The Elektro gate for this band is El2. Entries from several
                                ' bands accumulate in the same Elektro array in input order.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El2") Then
                                    If ribElektroBauteilliste.ToolTip = "" Then
                                        ribElektroBauteilliste.ToolTip = z
                                    Else
                                        ribElektroBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListEl(intZaehlerEl)
                                    arrayTypBauListEl(intZaehlerEl) = z
                                    intZaehlerEl += 1
                                End If
                            ' This band takes the prefixes 30 to 39, e.g. "37 Wand", and every key
                            ' ends in 3.
                            Case 30 To 39
                                ' As in every band, the Alle flag is read from the file again for
                                ' each entry, so a change to the INI file during the loop would
                                ' affect only the later entries.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle3") Then
                                    If ribAlleBauteilliste.ToolTip = "" Then
                                        ribAlleBauteilliste.ToolTip = z
                                    Else
                                        ribAlleBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAlle(intZaehlerAlle)
                                    arrayTypBauListAlle(intZaehlerAlle) = z
                                    intZaehlerAlle += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar3") Then
                                    If ribArBauteilliste.ToolTip = "" Then
                                        ribArBauteilliste.ToolTip = z
                                    Else
                                        ribArBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAr(intZaehlerAr)
                                    arrayTypBauListAr(intZaehlerAr) = z
                                    intZaehlerAr += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz3") Then
                                    If ribHzBauteilliste.ToolTip = "" Then
                                        ribHzBauteilliste.ToolTip = z
                                    Else
                                        ribHzBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ' The Hz array and the Hz tooltip grow together. After the
                                    ' loop, the tooltip of a filled category holds as many lines
                                    ' as its array holds elements, provided no entry itself
                                    ' contains a line break.
                                    ReDim Preserve arrayTypBauListHz(intZaehlerHz)
                                    arrayTypBauListHz(intZaehlerHz) = z
                                    intZaehlerHz += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu3") Then
                                    If ribLuBauteilliste.ToolTip = "" Then
                                        ribLuBauteilliste.ToolTip = z
                                    Else
                                        ribLuBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListLu(intZaehlerLu)
                                    arrayTypBauListLu(intZaehlerLu) = z
                                    intZaehlerLu += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa3") Then
                                    If ribSaBauteilliste.ToolTip = "" Then
                                        ribSaBauteilliste.ToolTip = z
                                    Else
                                        ribSaBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListSa(intZaehlerSa)
                                    arrayTypBauListSa(intZaehlerSa) = z
                                    intZaehlerSa += 1
                                End If
                                ' The Elektro flag for this band is El3. When it is off, entries
                                ' from 30 to 39 never reach the Elektro tooltip or array.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El3") Then
                                    If ribElektroBauteilliste.ToolTip = "" Then
                                        ribElektroBauteilliste.ToolTip = z
                                    Else
                                        ribElektroBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListEl(intZaehlerEl)
                                    arrayTypBauListEl(intZaehlerEl) = z
                                    intZaehlerEl += 1
                                End If
                            ' This band takes the prefixes 40 to 49, and its flag keys end in 4.
                            Case 40 To 49
                                ' With Alle4 set, "42 Decke" is appended to the Alle tooltip and
                                ' stored at index intZaehlerAlle before the counter advances.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle4") Then
                                    If ribAlleBauteilliste.ToolTip = "" Then
                                        ribAlleBauteilliste.ToolTip = z
                                    Else
                                        ribAlleBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAlle(intZaehlerAlle)
                                    arrayTypBauListAlle(intZaehlerAlle) = z
                                    intZaehlerAlle += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar4") Then
                                    If ribArBauteilliste.ToolTip = "" Then
                                        ribArBauteilliste.ToolTip = z
                                    Else
                                        ribArBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAr(intZaehlerAr)
                                    arrayTypBauListAr(intZaehlerAr) = z
                                    intZaehlerAr += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz4") Then
                                    If ribHzBauteilliste.ToolTip = "" Then
                                        ribHzBauteilliste.ToolTip = z
                                    Else
                                        ribHzBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListHz(intZaehlerHz)
                                    arrayTypBauListHz(intZaehlerHz) = z
                                    intZaehlerHz += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu4") Then
                                    If ribLuBauteilliste.ToolTip = "" Then
                                        ribLuBauteilliste.ToolTip = z
                                    Else
                                        ribLuBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListLu(intZaehlerLu)
                                    arrayTypBauListLu(intZaehlerLu) = z
                                    intZaehlerLu += 1
                                End If
                                ' The Sa flag for this band is Sa4. Skipping it leaves
                                ' intZaehlerSa unchanged, so the next Sa hit from any band reuses
                                ' that index.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa4") Then
                                    If ribSaBauteilliste.ToolTip = "" Then
                                        ribSaBauteilliste.ToolTip = z
                                    Else
                                        ribSaBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListSa(intZaehlerSa)
                                    arrayTypBauListSa(intZaehlerSa) = z
                                    intZaehlerSa += 1
                                End If
                                ' This block gates the Elektro list for the 40 to 49 band by the
                                ' key string written here. It writes to ribElektroBauteilliste and
                                ' arrayTypBauListEl like the other Elektro blocks.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "EL4") Then
                                    If ribElektroBauteilliste.ToolTip = "" Then
                                        ribElektroBauteilliste.ToolTip = z
                                    Else
                                        ribElektroBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListEl(intZaehlerEl)
                                    arrayTypBauListEl(intZaehlerEl) = z
                                    intZaehlerEl += 1
                                End If
                            ' This band takes the prefixes 50 to 59, and its keys end in 5.
                            Case 50 To 59
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle5") Then
                                    If ribAlleBauteilliste.ToolTip = "" Then
                                        ribAlleBauteilliste.ToolTip = z
                                    Else
                                        ribAlleBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAlle(intZaehlerAlle)
                                    arrayTypBauListAlle(intZaehlerAlle) = z
                                    intZaehlerAlle += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar5") Then
                                    If ribArBauteilliste.ToolTip = "" Then
                                        ribArBauteilliste.ToolTip = z
                                    Else
                                        ribArBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAr(intZaehlerAr)
                                    arrayTypBauListAr(intZaehlerAr) = z
                                    intZaehlerAr += 1
                                End If
                                ' With Hz5 set and Hz previously empty, the tooltip becomes just z
                                ' (no leading newline), the array gets one element at index 0 and
                                ' intZaehlerHz becomes 1.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz5") Then
                                    If ribHzBauteilliste.ToolTip = "" Then
                                        ribHzBauteilliste.ToolTip = z
                                    Else
                                        ribHzBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListHz(intZaehlerHz)
                                    arrayTypBauListHz(intZaehlerHz) = z
                                    intZaehlerHz += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu5") Then
                                    If ribLuBauteilliste.ToolTip = "" Then
                                        ribLuBauteilliste.ToolTip = z
                                    Else
                                        ribLuBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListLu(intZaehlerLu)
                                    arrayTypBauListLu(intZaehlerLu) = z
                                    intZaehlerLu += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa5") Then
                                    If ribSaBauteilliste.ToolTip = "" Then
                                        ribSaBauteilliste.ToolTip = z
                                    Else
                                        ribSaBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListSa(intZaehlerSa)
                                    arrayTypBauListSa(intZaehlerSa) = z
                                    intZaehlerSa += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El5") Then
                                    If ribElektroBauteilliste.ToolTip = "" Then
                                        ribElektroBauteilliste.ToolTip = z
                                    Else
                                        ribElektroBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListEl(intZaehlerEl)
                                    arrayTypBauListEl(intZaehlerEl) = z
                                    intZaehlerEl += 1
                                End If
                            ' This band takes the prefixes 60 to 69, and its keys end in 6.
                            Case 60 To 69
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle6") Then
                                    If ribAlleBauteilliste.ToolTip = "" Then
                                        ribAlleBauteilliste.ToolTip = z
                                    Else
                                        ribAlleBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAlle(intZaehlerAlle)
                                    arrayTypBauListAlle(intZaehlerAlle) = z
                                    intZaehlerAlle += 1
                                End If
                                ' The Ar list for this band is gated by Ar6. Its entries are added
                                ' to the same arrayTypBauListAr as those of all other bands.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar6") Then
                                    If ribArBauteilliste.ToolTip = "" Then
                                        ribArBauteilliste.ToolTip = z
                                    Else
                                        ribArBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAr(intZaehlerAr)
                                    arrayTypBauListAr(intZaehlerAr) = z
                                    intZaehlerAr += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz6") Then
                                    If ribHzBauteilliste.ToolTip = "" Then
                                        ribHzBauteilliste.ToolTip = z
                                    Else
                                        ribHzBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListHz(intZaehlerHz)
                                    arrayTypBauListHz(intZaehlerHz) = z
                                    intZaehlerHz += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu6") Then
                                    If ribLuBauteilliste.ToolTip = "" Then
                                        ribLuBauteilliste.ToolTip = z
                                    Else
                                        ribLuBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListLu(intZaehlerLu)
                                    arrayTypBauListLu(intZaehlerLu) = z
                                    intZaehlerLu += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa6") Then
                                    If ribSaBauteilliste.ToolTip = "" Then
                                        ribSaBauteilliste.ToolTip = z
                                    Else
                                        ribSaBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListSa(intZaehlerSa)
                                    arrayTypBauListSa(intZaehlerSa) = z
                                    intZaehlerSa += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El6") Then
                                    If ribElektroBauteilliste.ToolTip = "" Then
                                        ribElektroBauteilliste.ToolTip = z
                                    Else
                                        ribElektroBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListEl(intZaehlerEl)
                                    arrayTypBauListEl(intZaehlerEl) = z
                                    intZaehlerEl += 1
                                End If
                            ' This band takes the prefixes 70 to 79, and its keys end in 7.
                            Case 70 To 79
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle7") Then
                                    If ribAlleBauteilliste.ToolTip = "" Then
                                        ribAlleBauteilliste.ToolTip = z
                                    Else
                                        ribAlleBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAlle(intZaehlerAlle)
                                    arrayTypBauListAlle(intZaehlerAlle) = z
                                    intZaehlerAlle += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar7") Then
                                    If ribArBauteilliste.ToolTip = "" Then
                                        ribArBauteilliste.ToolTip = z
                                    Else
                                        ribArBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAr(intZaehlerAr)
                                    arrayTypBauListAr(intZaehlerAr) = z
                                    intZaehlerAr += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz7") Then
                                    If ribHzBauteilliste.ToolTip = "" Then
                                        ribHzBauteilliste.ToolTip = z
                                    Else
                                        ribHzBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListHz(intZaehlerHz)
                                    arrayTypBauListHz(intZaehlerHz) = z
                                    intZaehlerHz += 1
                                End If
                                ' The Lu list for this band is gated by Lu7. Three earlier Lu hits
                                ' put "71 Kanal" at index 3, as the fourth line of the Lu tooltip.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu7") Then
                                    If ribLuBauteilliste.ToolTip = "" Then
                                        ribLuBauteilliste.ToolTip = z
                                    Else
                                        ribLuBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListLu(intZaehlerLu)
                                    arrayTypBauListLu(intZaehlerLu) = z
                                    intZaehlerLu += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa7") Then
                                    If ribSaBauteilliste.ToolTip = "" Then
                                        ribSaBauteilliste.ToolTip = z
                                    Else
                                        ribSaBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListSa(intZaehlerSa)
                                    arrayTypBauListSa(intZaehlerSa) = z
                                    intZaehlerSa += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El7") Then
                                    If ribElektroBauteilliste.ToolTip = "" Then
                                        ribElektroBauteilliste.ToolTip = z
                                    Else
                                        ribElektroBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListEl(intZaehlerEl)
                                    arrayTypBauListEl(intZaehlerEl) = z
                                    intZaehlerEl += 1
                                End If
                            ' This band takes the prefixes 80 to 89, and its keys end in 8.
                            Case 80 To 89
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle8") Then
                                    If ribAlleBauteilliste.ToolTip = "" Then
                                        ribAlleBauteilliste.ToolTip = z
                                    Else
                                        ribAlleBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAlle(intZaehlerAlle)
                                    arrayTypBauListAlle(intZaehlerAlle) = z
                                    intZaehlerAlle += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar8") Then
                                    If ribArBauteilliste.ToolTip = "" Then
                                        ribArBauteilliste.ToolTip = z
                                    Else
                                        ribArBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAr(intZaehlerAr)
                                    arrayTypBauListAr(intZaehlerAr) = z
                                    intZaehlerAr += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz8") Then
                                    If ribHzBauteilliste.ToolTip = "" Then
                                        ribHzBauteilliste.ToolTip = z
                                    Else
                                        ribHzBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListHz(intZaehlerHz)
                                    arrayTypBauListHz(intZaehlerHz) = z
                                    intZaehlerHz += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu8") Then
                                    If ribLuBauteilliste.ToolTip = "" Then
                                        ribLuBauteilliste.ToolTip = z
                                    Else
                                        ribLuBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListLu(intZaehlerLu)
                                    arrayTypBauListLu(intZaehlerLu) = z
                                    intZaehlerLu += 1
                                End If
                                ' The Sa list for this band is gated by Sa8. The same entry may
                                ' also have been added above to Alle, Ar, Hz and Lu, each in its
                                ' own array.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa8") Then
                                    If ribSaBauteilliste.ToolTip = "" Then
                                        ribSaBauteilliste.ToolTip = z
                                    Else
                                        ribSaBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListSa(intZaehlerSa)
                                    arrayTypBauListSa(intZaehlerSa) = z
                                    intZaehlerSa += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El8") Then
                                    If ribElektroBauteilliste.ToolTip = "" Then
                                        ribElektroBauteilliste.ToolTip = z
                                    Else
                                        ribElektroBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListEl(intZaehlerEl)
                                    arrayTypBauListEl(intZaehlerEl) = z
                                    intZaehlerEl += 1
                                End If

                            ' This is the highest value two digits can reach, e.g. "99 Y", and
                            ' every key in this band ends in 9.
                            Case 90 To 99 ' 100er-Bereich
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle9") Then
                                    If ribAlleBauteilliste.ToolTip = "" Then
                                        ribAlleBauteilliste.ToolTip = z
                                    Else
                                        ribAlleBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAlle(intZaehlerAlle)
                                    arrayTypBauListAlle(intZaehlerAlle) = z
                                    intZaehlerAlle += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar9") Then
                                    If ribArBauteilliste.ToolTip = "" Then
                                        ribArBauteilliste.ToolTip = z
                                    Else
                                        ribArBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListAr(intZaehlerAr)
                                    arrayTypBauListAr(intZaehlerAr) = z
                                    intZaehlerAr += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz9") Then
                                    If ribHzBauteilliste.ToolTip = "" Then
                                        ribHzBauteilliste.ToolTip = z
                                    Else
                                        ribHzBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListHz(intZaehlerHz)
                                    arrayTypBauListHz(intZaehlerHz) = z
                                    intZaehlerHz += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu9") Then
                                    If ribLuBauteilliste.ToolTip = "" Then
                                        ribLuBauteilliste.ToolTip = z
                                    Else
                                        ribLuBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListLu(intZaehlerLu)
                                    arrayTypBauListLu(intZaehlerLu) = z
                                    intZaehlerLu += 1
                                End If
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa9") Then
                                    If ribSaBauteilliste.ToolTip = "" Then
                                        ribSaBauteilliste.ToolTip = z
                                    Else
                                        ribSaBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListSa(intZaehlerSa)
                                    arrayTypBauListSa(intZaehlerSa) = z
                                    intZaehlerSa += 1
                                End If
                                ' The Elektro gate for the last numbered band is El9. After this
                                ' block, control returns to the For Each for the next entry.
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El9") Then
                                    If ribElektroBauteilliste.ToolTip = "" Then
                                        ribElektroBauteilliste.ToolTip = z
                                    Else
                                        ribElektroBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ReDim Preserve arrayTypBauListEl(intZaehlerEl)
                                    arrayTypBauListEl(intZaehlerEl) = z
                                    intZaehlerEl += 1
                                End If

                            ' This case is reached for parsed values outside 0 to 99, such as the
                            ' prefix "-3" giving -3. Only the Alle list is considered here, gated
                            ' by the same Alle0 flag as the 0 to 9 band. Such entries therefore
                            ' never reach Ar, Hz, Lu, Sa or Elektro.
                            Case Else '13.11.2020
                                If clsini.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle0") Then
                                    If ribAlleBauteilliste.ToolTip = "" Then
                                        ribAlleBauteilliste.ToolTip = z
                                    Else
                                        ribAlleBauteilliste.ToolTip &= vbNewLine & z
                                    End If
                                    ' The entry shares the Alle counter with the numbered bands,
                                    ' so it keeps its place in input order among them in both the
                                    ' tooltip and the array.
                                    ReDim Preserve arrayTypBauListAlle(intZaehlerAlle)
                                    arrayTypBauListAlle(intZaehlerAlle) = z
                                    intZaehlerAlle += 1
                                End If
                        End Select
                    End If

                End If


            Next
        Catch
            ' The bare Catch treats every exception type the same way and shows a fixed code in a
            ' message box. Nothing is rolled back, so the tooltips and arrays keep whatever the
            ' loop built before the failure.
            MsgBox("Error 2056")
        End Try

    End Sub

End Class
