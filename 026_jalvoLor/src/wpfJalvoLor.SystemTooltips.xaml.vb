' Fills the hover tooltips of three ribbon controls and four type-name arrays from three incoming
' string lists. Plumbing rows are routed by their two-digit numeric prefix into the Hz and Sa
' groups, and mechanical rows into the Lu group. Each group only takes a prefix band whose
' TabConfig switch in the local INI file reads true. Wall rows are copied without any filtering.
' Tooltips and arrays are cleared at the start of every call, so each call rebuilds them from
' scratch.
Imports System.Windows.Controls

Imports Microsoft.SharePoint.Client
Imports DalroMex
Imports TabControl = System.Windows.Controls.TabControl
Imports System.Collections.Generic
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Analysis

Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Nothing is returned; the results land in the three ribbon tooltips and in array variables
    ''' that outlive the call and are left for other code to read.
    ''' </summary>
    Sub subSystemTooltipErstellen(ByVal listPlumbing As List(Of String), ByVal listMech As List(Of String), ByVal listWall As List(Of String))
        ' One reader instance is reused for every switch lookup in the loops below.
        Dim objClsIni As New clsINI

        Try

            'tooltip Anfang
            ribSaSystem.ToolTip = ""
            ' The tooltips must start empty because the loops only append, so without this reset a
            ' second call would show every row twice.
            ribLuSystem.ToolTip = ""
            ribHzSystem.ToolTip = ""

            'Objektklassen typen array reset
            arrayTypWallListAr = Nothing
            ' Setting the arrays to Nothing lets ReDim Preserve start again at length one, and a
            ' group that receives no row stays Nothing rather than becoming an empty array.
            arrayTypSystemListAlle = Nothing
            arrayTypSystemListHz = Nothing
            arrayTypSystemListLu = Nothing
            arrayTypSystemListSa = Nothing


            ' i, s, n and l hold the next free index of the wall, Hz, Sa and Lu arrays, so each
            ' array's length equals the number of rows added to it.
            Dim i As Integer = 0
            Dim a As Integer = 0
            Dim s As Integer = 0
            Dim l As Integer = 0
            Dim n As Integer = 0


            For Each strRow As String In listPlumbing
                ' Rows of two characters or fewer are skipped because the prefix must be followed
                ' by text, so a row of just "21" is ignored.
                If strRow.Length > 2 Then
                    ' Only the first two characters are examined. For "21 Heating", Remove(2)
                    ' yields "21" and CInt gives 21, so Case 20 To 29 applies. A prefix outside
                    ' the listed bands matches no case and the row is dropped.
                    If IsNumeric(strRow.Remove(2)) Then
                        Dim objectI As Integer = CInt(strRow.Remove(2))
                        Select Case objectI
                            Case 0 To 9
                                ' CBool of the INI value decides whether the row is added. A value
                                ' CBool cannot convert throws and sends the whole call to the
                                ' Catch block.
                                If CBool(objClsIni.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz0")) Then
                                    ' The first entry is set directly so the tooltip does not
                                    ' begin with a line break, and later entries are joined with
                                    ' CRLF.
                                    If ribHzSystem.ToolTip = "" Then
                                        ribHzSystem.ToolTip = strRow
                                    Else
                                        ribHzSystem.ToolTip &= vbCrLf & strRow
                                    End If
                                    'Objektklassen
                                    ReDim Preserve arrayTypSystemListHz(s)
                                    arrayTypSystemListHz(s) = strRow
                                    s = s + 1
                                End If

                                ' Hz and Sa are checked independently, so one row lands in both
                                ' groups when both switches are on.
                                If CBool(objClsIni.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa0")) Then

                                    If ribSaSystem.ToolTip = "" Then
                                        ribSaSystem.ToolTip = strRow
                                    Else
                                        ribSaSystem.ToolTip &= vbCrLf & strRow
                                    End If


                                    'Objektklassen
                                    ReDim Preserve arrayTypSystemListSa(n)
                                    arrayTypSystemListSa(n) = strRow
                                    n = n + 1
                                End If
                            ' Band 20 to 29 behaves like band 0 to 9 but is gated by the Hz2 and
                            ' Sa2 switches.
                            Case 20 To 29
                                If CBool(objClsIni.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz2")) Then
                                    If ribHzSystem.ToolTip = "" Then
                                        ribHzSystem.ToolTip = strRow
                                    Else
                                        ribHzSystem.ToolTip &= vbCrLf & strRow
                                    End If
                                    'Objektklassen
                                    ReDim Preserve arrayTypSystemListHz(s)
                                    arrayTypSystemListHz(s) = strRow
                                    s = s + 1
                                End If

                                If CBool(objClsIni.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa2")) Then

                                    If ribSaSystem.ToolTip = "" Then
                                        ribSaSystem.ToolTip = strRow
                                    Else
                                        ribSaSystem.ToolTip &= vbCrLf & strRow
                                    End If


                                    'Objektklassen
                                    ReDim Preserve arrayTypSystemListSa(n)
                                    arrayTypSystemListSa(n) = strRow
                                    n = n + 1
                                End If
                            ' Band 40 to 49 follows the same pattern with the Hz4 and Sa4
                            ' switches. Plumbing prefixes 10 to 19 and 30 to 39 fall through
                            ' unused.
                            Case 40 To 49
                                If CBool(objClsIni.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Hz4")) Then
                                    If ribHzSystem.ToolTip = "" Then
                                        ribHzSystem.ToolTip = strRow
                                    Else
                                        ribHzSystem.ToolTip &= vbCrLf & strRow
                                    End If
                                    'Objektklassen
                                    ReDim Preserve arrayTypSystemListHz(s)
                                    arrayTypSystemListHz(s) = strRow
                                    s = s + 1
                                End If

                                If CBool(objClsIni.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Sa4")) Then

                                    If ribSaSystem.ToolTip = "" Then
                                        ribSaSystem.ToolTip = strRow
                                    Else
                                        ribSaSystem.ToolTip &= vbCrLf & strRow
                                    End If


                                    'Objektklassen
                                    ReDim Preserve arrayTypSystemListSa(n)
                                    arrayTypSystemListSa(n) = strRow
                                    n = n + 1
                                End If

                        End Select

                    End If


                End If
            Next


            ' Mechanical rows use the same prefix parsing but feed only the Lu group, with band 0
            ' to 9 gated by Lu0 and band 30 to 39 by Lu3.
            For Each strRow As String In listMech
                If strRow.Length > 2 Then
                    If IsNumeric(strRow.Remove(2)) Then
                        Dim objectI As Integer = CInt(strRow.Remove(2))
                        Select Case objectI
                            Case 0 To 9
                                If CBool(objClsIni.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu0")) Then
                                    If ribLuSystem.ToolTip = "" Then
                                        ribLuSystem.ToolTip = strRow
                                    Else
                                        ribLuSystem.ToolTip &= vbCrLf & strRow
                                    End If
                                    'Objektklassen
                                    ReDim Preserve arrayTypSystemListLu(l)
                                    arrayTypSystemListLu(l) = strRow
                                    l = l + 1
                                End If
                            Case 30 To 39
                                If CBool(objClsIni.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "Lu3")) Then
                                    If ribLuSystem.ToolTip = "" Then
                                        ribLuSystem.ToolTip = strRow
                                    Else
                                        ribLuSystem.ToolTip &= vbCrLf & strRow
                                    End If
                                    'Objektklassen
                                    ReDim Preserve arrayTypSystemListLu(l)
                                    arrayTypSystemListLu(l) = strRow
                                    l = l + 1
                                End If
                        End Select

                    End If


                End If
            Next
            ' Wall rows skip the length, prefix and INI checks. Every entry is copied into the
            ' wall array in list order, and this array never feeds a tooltip.
            For Each strRow As String In listWall
                ReDim Preserve arrayTypWallListAr(i)
                arrayTypWallListAr(i) = strRow
                i = i + 1
            Next
        Catch ex As Exception
            ' Any error stops processing. Tooltips and arrays are put back to their empty
            ' state so no partly filled result remains, and a list passed as Nothing also ends here.
            ribSaSystem.ToolTip = ""
            ribLuSystem.ToolTip = ""
            ribHzSystem.ToolTip = ""
            arrayTypWallListAr = Nothing
            arrayTypSystemListAlle = Nothing
            arrayTypSystemListHz = Nothing
            arrayTypSystemListLu = Nothing
            arrayTypSystemListSa = Nothing
            ' The error number and the exception text are shown to the user, and the method then
            ' returns normally without rethrowing.
            MsgBox("Error 2056" & vbCrLf & ex.Message)
        End Try


    End Sub
End Class
