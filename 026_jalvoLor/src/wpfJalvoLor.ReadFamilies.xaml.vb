' Fills the pane's library combo boxes from two folder trees on disk: the standard family library
' and an optional company library, both found through paths read from the global INI file. Each
' subfolder whose name starts with a two-digit number is given a category by the tens digit of
' that number. For each category, switches in the TabConfig section of the local INI file decide
' which lists receive the folder: the all-list, Ar, Hz, Lu, Sa or El. Standard folders are listed
' under a name from funVerzeichnisNameTranslate, and company folders under their raw name prefixed
' with "(Firma)_". A company folder with the same name as a standard folder is left out, and the
' lists are cleared first so the method can be called again to refresh them.
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.Attributes
Imports System.Windows.Interop
Imports System.Windows
Imports tinCommands

Partial Public Class wpfJalvoLor
    Inherits UserControl
    Implements IDockablePaneProvider


    ''' <summary>
    ''' Rebuilds the library lists from disk. It relies on the class fields strBrowserGlobalINIPath
    ''' and strBrowserLokalINIPath already holding the INI file paths, and it overwrites the class
    ''' fields myclsTinCommands and strRFANameTrans as scratch state while it runs. Most errors are
    ''' reported in message boxes rather than thrown, so callers get no failure signal from those
    ''' parts.
    ''' </summary>
    Sub subFamilienEinlesen()


        ' One INI helper serves every lookup below: the two library paths come from the global
        ' file, and all TabConfig switches come from the local file.
        Dim myTinINI As New clsINI
        ' Root of the standard family library; each direct subfolder is one candidate entry.
        ' Entries are added in the order GetDirectories returns the folders, which .NET does not
        ' promise to be sorted.
        Dim strProgramPath As String = myTinINI.Browser_ProgrammPath_Family(strBrowserGlobalINIPath)
        ' This line and the path lookup above run outside any Try. An exception from either, such
        ' as the one DirectoryInfo raises for an empty path string, therefore reaches the caller
        ' instead of a message box.
        Dim myDir As IO.DirectoryInfo = New IO.DirectoryInfo(strProgramPath)

        ' If the standard library is missing, nothing is loaded, not even the company library. The
        ' lists also keep whatever they held before, because the clearing step below has not run
        ' yet.
        If myDir.Exists = False Then
            MsgBox(strDialog1)
            Exit Sub
        End If

        Try
            ' Clearing before refilling stops a repeated call from appending duplicate entries to
            ' the lists.
            cboBibAlle.Items.Clear()
            cboBibAr.Items.Clear()
            cboBibHeizung.Items.Clear()
            cboBibLuft.Items.Clear()
            cboBibWasser.Items.Clear()
            cboBibElektro.Items.Clear()
            cboBibGas.Items.Clear()

        Catch ex As Exception
            ' A failure here is only shown; loading goes on, and new items are appended to
            ' whatever the lists still hold.
            MsgBox(ex.Message)
        End Try

        ''' *******************************************************************
        ''' Family Library
        ''' *******************************************************************

        For Each directorie As IO.DirectoryInfo In myDir.GetDirectories()


            ' Each standard subfolder has its own Try, so a folder that fails, for example in name
            ' translation, shows a message and the loop moves on. The GetDirectories call in the
            ' loop header sits outside this Try, so a failure to enumerate the root propagates to
            ' the caller.
            Try
                ' Only names with at least one character after the two-character prefix qualify; a
                ' folder named just "12" is ignored.
                If directorie.Name.Length > 2 Then
                    ' Remove(2) keeps the first two characters, so "37Abc" yields "37". Folders
                    ' whose prefix is not numeric, such as "Ab12", are skipped without a message.
                    If IsNumeric(directorie.Name.Remove(2)) Then

                        ' A new clsTinCommands is created for every qualifying folder and stored
                        ' in the class field, replacing the previous instance.
                        myclsTinCommands = New clsTinCommands
                        ' The display text is derived from the full folder path, not just the
                        ' name. It is held in a class field that each iteration overwrites, and it
                        ' is trimmed before being added to any list.
                        strRFANameTrans = myclsTinCommands.funVerzeichnisNameTranslate(directorie.FullName)


                        ' A plain prefix such as "07" gives 7 and "37" gives 37. A leading minus,
                        ' as in "-3Abc", passes IsNumeric and gives -3.
                        Dim intMyKategory As Integer = CInt(directorie.Name.Remove(2))
                        ' Only the tens digit matters: the ranges 0–9, 10–19 and so on up to 90–99
                        ' map to key suffixes 0 to 9. So "37Abc" reads the keys Alle3, Ar3, Hz3,
                        ' Lu3, Sa3 and El3.
                        Select Case intMyKategory
                            ' The six checks are independent, so a folder can land in several
                            ' lists at once, or in none when all six switches are off. Every case
                            ' below repeats this pattern, and only the suffix of the keys changes.
                            Case 0 To 9
                                '*** 0

                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle0") = True Then cboBibAlle.Items.Add(strRFANameTrans.Trim)
                                ' Key prefixes pair with boxes as follows: Alle with cboBibAlle,
                                ' Ar with cboBibAr, Hz with cboBibHeizung, Lu with cboBibLuft, Sa
                                ' with cboBibWasser and El with cboBibElektro.
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar0") = True Then cboBibAr.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz0") = True Then cboBibHeizung.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu0") = True Then cboBibLuft.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa0") = True Then cboBibWasser.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El0") = True Then cboBibElektro.Items.Add(strRFANameTrans.Trim)


                            Case 10 To 19
                                '*** 1
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle1") = True Then cboBibAlle.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar1") = True Then cboBibAr.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz1") = True Then cboBibHeizung.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu1") = True Then cboBibLuft.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa1") = True Then cboBibWasser.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El1") = True Then cboBibElektro.Items.Add(strRFANameTrans.Trim)


                            Case 20 To 29
                                '*** 2
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle2") = True Then cboBibAlle.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar2") = True Then cboBibAr.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz2") = True Then cboBibHeizung.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu2") = True Then cboBibLuft.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa2") = True Then cboBibWasser.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El2") = True Then cboBibElektro.Items.Add(strRFANameTrans.Trim)


                            Case 30 To 39
                                '*** 3
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle3") = True Then cboBibAlle.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar3") = True Then cboBibAr.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz3") = True Then cboBibHeizung.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu3") = True Then cboBibLuft.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa3") = True Then cboBibWasser.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El3") = True Then cboBibElektro.Items.Add(strRFANameTrans.Trim)


                            ' A folder such as "40Abc" reaches this branch and is tested against
                            ' the keys ending in 4.
                            Case 40 To 49
                                '*** 4
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle4") = True Then cboBibAlle.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar4") = True Then cboBibAr.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz4") = True Then cboBibHeizung.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu4") = True Then cboBibLuft.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa4") = True Then cboBibWasser.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "EL4") = True Then cboBibElektro.Items.Add(strRFANameTrans.Trim)


                            Case 50 To 59
                                '*** 5
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle5") = True Then cboBibAlle.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar5") = True Then cboBibAr.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz5") = True Then cboBibHeizung.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu5") = True Then cboBibLuft.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa5") = True Then cboBibWasser.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El5") = True Then cboBibElektro.Items.Add(strRFANameTrans.Trim)


                            Case 60 To 69
                                '*** 6
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle6") = True Then cboBibAlle.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar6") = True Then cboBibAr.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz6") = True Then cboBibHeizung.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu6") = True Then cboBibLuft.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa6") = True Then cboBibWasser.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El6") = True Then cboBibElektro.Items.Add(strRFANameTrans.Trim)


                            Case 70 To 79
                                '*** 7
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle7") = True Then cboBibAlle.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar7") = True Then cboBibAr.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz7") = True Then cboBibHeizung.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu7") = True Then cboBibLuft.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa7") = True Then cboBibWasser.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El7") = True Then cboBibElektro.Items.Add(strRFANameTrans.Trim)


                            Case 80 To 89
                                '*** 8
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle8") = True Then cboBibAlle.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar8") = True Then cboBibAr.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz8") = True Then cboBibHeizung.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu8") = True Then cboBibLuft.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa8") = True Then cboBibWasser.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El8") = True Then cboBibElektro.Items.Add(strRFANameTrans.Trim)


                            ' Prefixes 90 to 99 are the top of the two-digit range; "99Abc" reads
                            ' the keys ending in 9.
                            Case 90 To 99
                                '*** 9
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle9") = True Then cboBibAlle.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar9") = True Then cboBibAr.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz9") = True Then cboBibHeizung.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu9") = True Then cboBibLuft.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa9") = True Then cboBibWasser.Items.Add(strRFANameTrans.Trim)
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El9") = True Then cboBibElektro.Items.Add(strRFANameTrans.Trim)
                            ' Reached only by a value outside 0 to 99, such as -3 from a "-3Abc"
                            ' folder. Such folders can appear only in the all-list, and the Alle0
                            ' switch governs them.
                            Case Else
                                If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle0") = True Then cboBibAlle.Items.Add(strRFANameTrans.Trim)

                        End Select

                    End If
                End If


            Catch ex As Exception
                ' The message comes from whichever call failed for this folder. Entries this
                ' folder already added to some lists in this pass stay there.
                MsgBox(ex.Message)
            End Try


        Next

        ''' *******************************************************************
        ''' Firmen Family Library
        ''' *******************************************************************

        Try

            ' An empty company path switches the whole company section off. The path is read from
            ' the global INI file twice, once here and once to build the DirectoryInfo.
            If myTinINI.Browser_ProgrammPath_Family_Firma(strBrowserGlobalINIPath) <> "" Then

                Dim myDirFirma As IO.DirectoryInfo = New IO.DirectoryInfo(myTinINI.Browser_ProgrammPath_Family_Firma(strBrowserGlobalINIPath))
                ' A missing company folder is skipped without a message, unlike a missing standard
                ' library.
                If myDirFirma.Exists Then
                    ' A single Try covers this whole loop. One failing company folder therefore
                    ' ends the company section, and the remaining company folders are not listed.
                    For Each directorie As IO.DirectoryInfo In myDirFirma.GetDirectories()

                        ' Set when the standard library already has a subfolder with this name.
                        ' Such company folders are not listed, so the standard entry takes
                        ' precedence.
                        Dim bolExist As Boolean = False
                        ' The standard library path is read again from the global INI file and
                        ' enumerated anew for every company folder. The work therefore grows with
                        ' the product of both folder counts.
                        Dim myDirFirmaStandard As IO.DirectoryInfo = New IO.DirectoryInfo(myTinINI.Browser_ProgrammPath_Family(strBrowserGlobalINIPath))
                        For Each fileStandard As IO.DirectoryInfo In myDirFirmaStandard.GetDirectories()
                            ' Names are compared whole, prefix included: "21Abc" in both trees
                            ' counts as a duplicate, while "21Abc" and "22Abc" do not.
                            If fileStandard.Name = directorie.Name Then
                                bolExist = True
                                Exit For
                            End If
                        Next

                        If bolExist = False Then
                            ' From here on, the same prefix rules apply as for the standard
                            ' library: at least three characters, and a numeric first pair.
                            If directorie.Name.Length > 2 Then
                                If IsNumeric(directorie.Name.Remove(2)) Then

                                    ' The category is chosen exactly as for standard folders and
                                    ' the same TabConfig keys are read. A switch therefore turns a
                                    ' category on or off for both libraries together.
                                    Dim intMyKategory As Integer = CInt(directorie.Name.Remove(2))
                                    Select Case intMyKategory
                                        Case 0 To 9
                                            '*** 0

                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle0") = True Then cboBibAlle.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            ' Company entries are not translated: the text is
                                            ' "(Firma)_" followed by the trimmed folder name, e.g.
                                            ' "(Firma)_21Abc", which keeps them apart from the
                                            ' translated standard entries. They appear after all
                                            ' standard entries because this section runs second.
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar0") = True Then cboBibAr.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz0") = True Then cboBibHeizung.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu0") = True Then cboBibLuft.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa0") = True Then cboBibWasser.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El0") = True Then cboBibElektro.Items.Add("(Firma)_" & directorie.Name.Trim)


                                        Case 10 To 19
                                            '*** 1
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle1") = True Then cboBibAlle.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar1") = True Then cboBibAr.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz1") = True Then cboBibHeizung.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu1") = True Then cboBibLuft.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa1") = True Then cboBibWasser.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El1") = True Then cboBibElektro.Items.Add("(Firma)_" & directorie.Name.Trim)


                                        Case 20 To 29
                                            '*** 2
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle2") = True Then cboBibAlle.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar2") = True Then cboBibAr.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz2") = True Then cboBibHeizung.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu2") = True Then cboBibLuft.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa2") = True Then cboBibWasser.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El2") = True Then cboBibElektro.Items.Add("(Firma)_" & directorie.Name.Trim)


                                        Case 30 To 39
                                            '*** 3
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle3") = True Then cboBibAlle.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar3") = True Then cboBibAr.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz3") = True Then cboBibHeizung.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu3") = True Then cboBibLuft.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa3") = True Then cboBibWasser.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El3") = True Then cboBibElektro.Items.Add("(Firma)_" & directorie.Name.Trim)


                                        Case 40 To 49
                                            '*** 4
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle4") = True Then cboBibAlle.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar4") = True Then cboBibAr.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz4") = True Then cboBibHeizung.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu4") = True Then cboBibLuft.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa4") = True Then cboBibWasser.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "EL4") = True Then cboBibElektro.Items.Add("(Firma)_" & directorie.Name.Trim)


                                        Case 50 To 59
                                            '*** 5
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle5") = True Then cboBibAlle.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar5") = True Then cboBibAr.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz5") = True Then cboBibHeizung.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu5") = True Then cboBibLuft.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa5") = True Then cboBibWasser.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El5") = True Then cboBibElektro.Items.Add("(Firma)_" & directorie.Name.Trim)


                                        Case 60 To 69
                                            '*** 6
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle6") = True Then cboBibAlle.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar6") = True Then cboBibAr.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz6") = True Then cboBibHeizung.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu6") = True Then cboBibLuft.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa6") = True Then cboBibWasser.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El6") = True Then cboBibElektro.Items.Add("(Firma)_" & directorie.Name.Trim)


                                        Case 70 To 79
                                            '*** 7
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle7") = True Then cboBibAlle.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar7") = True Then cboBibAr.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz7") = True Then cboBibHeizung.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu7") = True Then cboBibLuft.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa7") = True Then cboBibWasser.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El7") = True Then cboBibElektro.Items.Add("(Firma)_" & directorie.Name.Trim)


                                        Case 80 To 89
                                            '*** 8
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle8") = True Then cboBibAlle.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar8") = True Then cboBibAr.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz8") = True Then cboBibHeizung.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu8") = True Then cboBibLuft.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa8") = True Then cboBibWasser.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El8") = True Then cboBibElektro.Items.Add("(Firma)_" & directorie.Name.Trim)


                                        ' As with the standard folders, "99Abc" lands here and is
                                        ' tested against the keys ending in 9.
                                        Case 90 To 99
                                            '*** 9
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle9") = True Then cboBibAlle.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Ar9") = True Then cboBibAr.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz9") = True Then cboBibHeizung.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu9") = True Then cboBibLuft.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa9") = True Then cboBibWasser.Items.Add("(Firma)_" & directorie.Name.Trim)
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "El9") = True Then cboBibElektro.Items.Add("(Firma)_" & directorie.Name.Trim)
                                        ' A negative prefix such as "-3" lands here, and only the
                                        ' Alle0 switch decides whether the company folder appears
                                        ' in the all-list.
                                        Case Else
                                            If myTinINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Alle0") = True Then cboBibAlle.Items.Add("(Firma)_" & directorie.Name.Trim)

                                    End Select

                                End If
                            End If
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Company entries added before the failure remain in the lists. The standard entries
            ' are not affected, because they were loaded earlier.
            MsgBox(ex.Message)
        End Try

    End Sub

End Class
