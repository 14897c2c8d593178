' Sorts a list of text entries into the per-tab string arrays of this control, using the number in
' each entry's first two characters and Boolean switches read from the TabConfig section of the
' INI file at strBrowserLokalINIPath. The main routine first resets every array through the
' clearing routine, then walks the list once, picks a decade from the two-digit prefix and appends
' the entry to each tab whose key for that decade reads as True. The arrays are fields shared by
' the whole partial class; they grow one element at a time, and each has its own counter. Any
' exception during the walk resets all arrays to Nothing and shows a message box.
Imports Autodesk.Revit.UI
Imports RaldeRio.AltCADCurtainWall
Imports RaldeRio.AltCADCurtainWall.tools
Imports System.Windows.Interop

Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' verteilt die TypBau-Angaben nach Themenbereichen (erste zwei Ziffern) auf die Listen der einzelnen Tabs,
    ''' je nach Einstellung im Abschnitt TabConfig der lokalen INI-Datei
    ''' </summary>
    ''' <param name="list">Liste mit den abgefragten TypBau-Angaben</param>
    Public Sub subBauteileTooltipErstellen(ByVal list As List(Of String))
        ' One INI reader serves every lookup in the loop; each entry that reaches a decade branch
        ' causes six separate reads of TabConfig keys.
        Dim iniTooltipps As New clsINI
        Try
            ' Clearing first is needed because every counter below starts at 0. If an array from
            ' an earlier call were left in place, ReDim Preserve to index 0 would shrink it to one
            ' element and overwrite that element, mixing old and new results.
            subTypBauListenLeeren()

            ' Each counter is both the number of entries stored so far in its array and the index
            ' of the next free slot, so after the loop every array's length equals its counter.
            Dim intCounterAlle As Integer = 0
            ' The counters are kept apart because a single entry can be added to some tabs and not
            ' others, so the arrays grow at different rates.
            Dim intCounterAr As Integer = 0
            Dim intCounterHz As Integer = 0
            Dim intCounterLu As Integer = 0
            Dim intCounterSa As Integer = 0
            Dim intCounterGa As Integer = 0
            Dim intCounterEl As Integer = 0

            ' Entries keep their order from the list in every array they reach. A list that is
            ' Nothing, or an element that is Nothing, raises an exception here or on the next
            ' line, and the Catch block then empties all arrays.
            For Each s In list
                ' Only entries longer than two characters are sorted; an entry such as "12" on its
                ' own, or a single character, is skipped and added to no tab.
                If s.Length > 2 Then
                    ' Remove(2) cuts the string at index 2 and keeps only its first two
                    ' characters, so "37 Wall" gives "37". An entry whose prefix is not numeric,
                    ' such as "A1x", is skipped entirely and reaches not even the Alle list.
                    If IsNumeric(s.Remove(2)) Then
                        ' The integer value of the prefix picks the branch by its tens digit. For
                        ' example "05x" gives 5 and the 0 to 9 branch, and "37x" gives 37 and the
                        ' 30 to 39 branch. Each branch reads keys whose last character is that
                        ' digit.
                        Select Case CInt(s.Remove(2))
                            Case 0 To 9
                                ' CBool turns the text read from the INI file into a Boolean. A
                                ' value it cannot convert, meaning neither True/False nor a
                                ' number, raises an InvalidCastException that ends the whole run
                                ' through the Catch block.
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle0")) = True Then
                                    ' ReDim Preserve on an array that is still Nothing creates a
                                    ' one-element array; on an existing array it copies the old
                                    ' entries into an array one element longer. With two matching
                                    ' entries the array is sized to index 0, then to index 1,
                                    ' ending with length 2.
                                    ReDim Preserve arrayTypBauListAlle(intCounterAlle)
                                    ' The counter is used as the index before it is raised, so it
                                    ' always points to the slot that the ReDim above has just
                                    ' created.
                                    arrayTypBauListAlle(intCounterAlle) = s
                                    ' Raising the counter only inside the If keeps it equal to the
                                    ' array length when the key is False and nothing is added.
                                    intCounterAlle += 1
                                End If
                                ' The tab keys are checked one after another and not as
                                ' alternatives, so one entry can land in Alle, Ar and further tabs
                                ' at the same time.
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar0")) = True Then
                                    ReDim Preserve arrayTypBauListAr(intCounterAr)
                                    arrayTypBauListAr(intCounterAr) = s
                                    intCounterAr += 1
                                End If
                                ' The same grow, store and count pattern repeats for each tab,
                                ' each with its own array and counter, so an entry's position in
                                ' one array says nothing about its position in another.
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz0")) = True Then
                                    ReDim Preserve arrayTypBauListHz(intCounterHz)
                                    arrayTypBauListHz(intCounterHz) = s
                                    intCounterHz += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu0")) = True Then
                                    ReDim Preserve arrayTypBauListLu(intCounterLu)
                                    arrayTypBauListLu(intCounterLu) = s
                                    intCounterLu += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa0")) = True Then
                                    ReDim Preserve arrayTypBauListSa(intCounterSa)
                                    arrayTypBauListSa(intCounterSa) = s
                                    intCounterSa += 1
                                End If
                                ' The El list is the last of the six lists read in each decade
                                ' branch; after it the Select ends and the loop moves on to the
                                ' next entry.
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El0")) = True Then
                                    ReDim Preserve arrayTypBauListEl(intCounterEl)
                                    arrayTypBauListEl(intCounterEl) = s
                                    intCounterEl += 1
                                End If
                            ' A prefix from 10 to 19, such as "15x", is checked against the keys
                            ' ending in 1, for example Alle1 and Ar1. An entry added here follows
                            ' any entries from other decades that came before it in the list.
                            Case 10 To 19
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle1")) = True Then
                                    ReDim Preserve arrayTypBauListAlle(intCounterAlle)
                                    arrayTypBauListAlle(intCounterAlle) = s
                                    intCounterAlle += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar1")) = True Then
                                    ReDim Preserve arrayTypBauListAr(intCounterAr)
                                    arrayTypBauListAr(intCounterAr) = s
                                    intCounterAr += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz1")) = True Then
                                    ReDim Preserve arrayTypBauListHz(intCounterHz)
                                    arrayTypBauListHz(intCounterHz) = s
                                    intCounterHz += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu1")) = True Then
                                    ReDim Preserve arrayTypBauListLu(intCounterLu)
                                    arrayTypBauListLu(intCounterLu) = s
                                    intCounterLu += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa1")) = True Then
                                    ReDim Preserve arrayTypBauListSa(intCounterSa)
                                    arrayTypBauListSa(intCounterSa) = s
                                    intCounterSa += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El1")) = True Then
                                    ReDim Preserve arrayTypBauListEl(intCounterEl)
                                    arrayTypBauListEl(intCounterEl) = s
                                    intCounterEl += 1
                                End If
                            ' A prefix from 20 to 29, such as "24x", is checked against the keys
                            ' ending in 2. Whether it lands in each tab depends only on that tab's
                            ' key for decade 2.
                            Case 20 To 29
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle2")) = True Then
                                    ReDim Preserve arrayTypBauListAlle(intCounterAlle)
                                    arrayTypBauListAlle(intCounterAlle) = s
                                    intCounterAlle += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar2")) = True Then
                                    ReDim Preserve arrayTypBauListAr(intCounterAr)
                                    arrayTypBauListAr(intCounterAr) = s
                                    intCounterAr += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz2")) = True Then
                                    ReDim Preserve arrayTypBauListHz(intCounterHz)
                                    arrayTypBauListHz(intCounterHz) = s
                                    intCounterHz += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu2")) = True Then
                                    ReDim Preserve arrayTypBauListLu(intCounterLu)
                                    arrayTypBauListLu(intCounterLu) = s
                                    intCounterLu += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa2")) = True Then
                                    ReDim Preserve arrayTypBauListSa(intCounterSa)
                                    arrayTypBauListSa(intCounterSa) = s
                                    intCounterSa += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El2")) = True Then
                                    ReDim Preserve arrayTypBauListEl(intCounterEl)
                                    arrayTypBauListEl(intCounterEl) = s
                                    intCounterEl += 1
                                End If
                            ' A prefix from 30 to 39, such as "37x", uses the keys ending in 3. If
                            ' only Alle3 and Hz3 read True, the entry lands in those two arrays
                            ' and the other counters stay unchanged.
                            Case 30 To 39
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle3")) = True Then
                                    ReDim Preserve arrayTypBauListAlle(intCounterAlle)
                                    arrayTypBauListAlle(intCounterAlle) = s
                                    intCounterAlle += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar3")) = True Then
                                    ReDim Preserve arrayTypBauListAr(intCounterAr)
                                    arrayTypBauListAr(intCounterAr) = s
                                    intCounterAr += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz3")) = True Then
                                    ReDim Preserve arrayTypBauListHz(intCounterHz)
                                    arrayTypBauListHz(intCounterHz) = s
                                    intCounterHz += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu3")) = True Then
                                    ReDim Preserve arrayTypBauListLu(intCounterLu)
                                    arrayTypBauListLu(intCounterLu) = s
                                    intCounterLu += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa3")) = True Then
                                    ReDim Preserve arrayTypBauListSa(intCounterSa)
                                    arrayTypBauListSa(intCounterSa) = s
                                    intCounterSa += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El3")) = True Then
                                    ReDim Preserve arrayTypBauListEl(intCounterEl)
                                    arrayTypBauListEl(intCounterEl) = s
                                    intCounterEl += 1
                                End If
                            ' A prefix from 40 to 49 uses the keys for decade 4. Each key is read
                            ' again for every entry in this decade, so the INI content at the
                            ' moment of each read decides the result.
                            Case 40 To 49
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle4")) = True Then
                                    ReDim Preserve arrayTypBauListAlle(intCounterAlle)
                                    arrayTypBauListAlle(intCounterAlle) = s
                                    intCounterAlle += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar4")) = True Then
                                    ReDim Preserve arrayTypBauListAr(intCounterAr)
                                    arrayTypBauListAr(intCounterAr) = s
                                    intCounterAr += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz4")) = True Then
                                    ReDim Preserve arrayTypBauListHz(intCounterHz)
                                    arrayTypBauListHz(intCounterHz) = s
                                    intCounterHz += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu4")) = True Then
                                    ReDim Preserve arrayTypBauListLu(intCounterLu)
                                    arrayTypBauListLu(intCounterLu) = s
                                    intCounterLu += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa4")) = True Then
                                    ReDim Preserve arrayTypBauListSa(intCounterSa)
                                    arrayTypBauListSa(intCounterSa) = s
                                    intCounterSa += 1
                                End If
                                ' This lookup uses the key text exactly as written here for the El
                                ' tab in decade 4.
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "EL4")) = True Then
                                    ReDim Preserve arrayTypBauListEl(intCounterEl)
                                    arrayTypBauListEl(intCounterEl) = s
                                    intCounterEl += 1
                                End If
                            ' A prefix from 50 to 59, such as "52x", is checked against the keys
                            ' ending in 5.
                            Case 50 To 59
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle5")) = True Then
                                    ReDim Preserve arrayTypBauListAlle(intCounterAlle)
                                    arrayTypBauListAlle(intCounterAlle) = s
                                    intCounterAlle += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar5")) = True Then
                                    ReDim Preserve arrayTypBauListAr(intCounterAr)
                                    arrayTypBauListAr(intCounterAr) = s
                                    intCounterAr += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz5")) = True Then
                                    ReDim Preserve arrayTypBauListHz(intCounterHz)
                                    arrayTypBauListHz(intCounterHz) = s
                                    intCounterHz += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu5")) = True Then
                                    ReDim Preserve arrayTypBauListLu(intCounterLu)
                                    arrayTypBauListLu(intCounterLu) = s
                                    intCounterLu += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa5")) = True Then
                                    ReDim Preserve arrayTypBauListSa(intCounterSa)
                                    arrayTypBauListSa(intCounterSa) = s
                                    intCounterSa += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El5")) = True Then
                                    ReDim Preserve arrayTypBauListEl(intCounterEl)
                                    arrayTypBauListEl(intCounterEl) = s
                                    intCounterEl += 1
                                End If
                            ' A prefix from 60 to 69 uses the keys ending in 6, with the same six
                            ' independent checks.
                            Case 60 To 69
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle6")) = True Then
                                    ReDim Preserve arrayTypBauListAlle(intCounterAlle)
                                    arrayTypBauListAlle(intCounterAlle) = s
                                    intCounterAlle += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar6")) = True Then
                                    ReDim Preserve arrayTypBauListAr(intCounterAr)
                                    arrayTypBauListAr(intCounterAr) = s
                                    intCounterAr += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz6")) = True Then
                                    ReDim Preserve arrayTypBauListHz(intCounterHz)
                                    arrayTypBauListHz(intCounterHz) = s
                                    intCounterHz += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu6")) = True Then
                                    ReDim Preserve arrayTypBauListLu(intCounterLu)
                                    arrayTypBauListLu(intCounterLu) = s
                                    intCounterLu += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa6")) = True Then
                                    ReDim Preserve arrayTypBauListSa(intCounterSa)
                                    arrayTypBauListSa(intCounterSa) = s
                                    intCounterSa += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El6")) = True Then
                                    ReDim Preserve arrayTypBauListEl(intCounterEl)
                                    arrayTypBauListEl(intCounterEl) = s
                                    intCounterEl += 1
                                End If
                            ' A prefix from 70 to 79 uses the keys ending in 7.
                            Case 70 To 79
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle7")) = True Then
                                    ReDim Preserve arrayTypBauListAlle(intCounterAlle)
                                    arrayTypBauListAlle(intCounterAlle) = s
                                    intCounterAlle += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar7")) = True Then
                                    ReDim Preserve arrayTypBauListAr(intCounterAr)
                                    arrayTypBauListAr(intCounterAr) = s
                                    intCounterAr += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz7")) = True Then
                                    ReDim Preserve arrayTypBauListHz(intCounterHz)
                                    arrayTypBauListHz(intCounterHz) = s
                                    intCounterHz += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu7")) = True Then
                                    ReDim Preserve arrayTypBauListLu(intCounterLu)
                                    arrayTypBauListLu(intCounterLu) = s
                                    intCounterLu += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa7")) = True Then
                                    ReDim Preserve arrayTypBauListSa(intCounterSa)
                                    arrayTypBauListSa(intCounterSa) = s
                                    intCounterSa += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El7")) = True Then
                                    ReDim Preserve arrayTypBauListEl(intCounterEl)
                                    arrayTypBauListEl(intCounterEl) = s
                                    intCounterEl += 1
                                End If
                            ' A prefix from 80 to 89 uses the keys ending in 8.
                            Case 80 To 89
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle8")) = True Then
                                    ReDim Preserve arrayTypBauListAlle(intCounterAlle)
                                    arrayTypBauListAlle(intCounterAlle) = s
                                    intCounterAlle += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar8")) = True Then
                                    ReDim Preserve arrayTypBauListAr(intCounterAr)
                                    arrayTypBauListAr(intCounterAr) = s
                                    intCounterAr += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz8")) = True Then
                                    ReDim Preserve arrayTypBauListHz(intCounterHz)
                                    arrayTypBauListHz(intCounterHz) = s
                                    intCounterHz += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu8")) = True Then
                                    ReDim Preserve arrayTypBauListLu(intCounterLu)
                                    arrayTypBauListLu(intCounterLu) = s
                                    intCounterLu += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa8")) = True Then
                                    ReDim Preserve arrayTypBauListSa(intCounterSa)
                                    arrayTypBauListSa(intCounterSa) = s
                                    intCounterSa += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El8")) = True Then
                                    ReDim Preserve arrayTypBauListEl(intCounterEl)
                                    arrayTypBauListEl(intCounterEl) = s
                                    intCounterEl += 1
                                End If
                            ' A prefix from 90 to 99, the highest a two-digit prefix can reach,
                            ' uses the keys ending in 9.
                            Case 90 To 99
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle9")) = True Then
                                    ReDim Preserve arrayTypBauListAlle(intCounterAlle)
                                    arrayTypBauListAlle(intCounterAlle) = s
                                    intCounterAlle += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar9")) = True Then
                                    ReDim Preserve arrayTypBauListAr(intCounterAr)
                                    arrayTypBauListAr(intCounterAr) = s
                                    intCounterAr += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz9")) = True Then
                                    ReDim Preserve arrayTypBauListHz(intCounterHz)
                                    arrayTypBauListHz(intCounterHz) = s
                                    intCounterHz += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu9")) = True Then
                                    ReDim Preserve arrayTypBauListLu(intCounterLu)
                                    arrayTypBauListLu(intCounterLu) = s
                                    intCounterLu += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa9")) = True Then
                                    ReDim Preserve arrayTypBauListSa(intCounterSa)
                                    arrayTypBauListSa(intCounterSa) = s
                                    intCounterSa += 1
                                End If
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El9")) = True Then
                                    ReDim Preserve arrayTypBauListEl(intCounterEl)
                                    arrayTypBauListEl(intCounterEl) = s
                                    intCounterEl += 1
                                End If
                            ' This branch is reached only when the prefix is numeric but its value
                            ' lies outside 0 to 99, for example "-3x", which gives -3. Such an
                            ' entry can go only to the Alle list and never to any other tab.
                            Case Else
                                ' The same Alle0 key as in the 0 to 9 branch decides it, so
                                ' turning off Alle0 also keeps these out-of-range entries out of
                                ' the Alle list.
                                If CBool(iniTooltipps.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle0")) = True Then
                                    ReDim Preserve arrayTypBauListAlle(intCounterAlle)
                                    arrayTypBauListAlle(intCounterAlle) = s
                                    intCounterAlle += 1
                                End If
                        End Select
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any exception inside the loop ends it at once. The arrays are put back to Nothing,
            ' so no tab shows a partial list.
            subTypBauListenLeeren()
            ' The message is shown only after the arrays have been reset, so the control never
            ' holds partial results while the message is open.
            MsgBox("Error 2056" & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the lists of all tabs back to Nothing.
    ''' </summary>
    Private Sub subTypBauListenLeeren()
        ' Nothing is used instead of a zero-length array, so code that reads these fields must
        ' treat Nothing as a tab with no entries. This also covers a successful run in which no
        ' entry matched a given tab.
        arrayTypBauListAlle = Nothing
        arrayTypBauListAr = Nothing
        arrayTypBauListHz = Nothing
        arrayTypBauListLu = Nothing
        arrayTypBauListSa = Nothing
        ' The Ga list is reset here along with the others, so every call of this routine leaves
        ' all seven tab arrays in the same state.
        arrayTypBauListGa = Nothing
        arrayTypBauListEl = Nothing
    End Sub

End Class
