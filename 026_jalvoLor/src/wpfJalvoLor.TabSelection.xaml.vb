' Switches the family browser between its category panels when a ribbon tab is chosen, and
' remembers which library subfolder each category last showed. When a tab is selected, the tab
' handler reads that category's saved subfolder name from the local INI file and checks that the
' folder exists under the family root read from the global INI file. If it does, the handler
' selects that name in the category's gallery and makes only that category's scroll viewer
' visible. Selecting a name in a gallery, by the user or by the tab handler, runs the gallery
' handler below. That handler writes the name back to the local INI and loads the folder's
' families through subFamilyExpanderLoad under the same category key the tab uses as its Tag.
Imports System
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB

Imports tinCommands
Imports System.Windows.Controls.Ribbon

Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl

#Region "Image Items von Browser Suche"
    ''' <summary>
    ''' Handles selection changes on the main ribbon and routes them by the selected tab's Tag; a
    ''' Tag matching none of the cases leaves every panel as it was. Most category branches follow
    ''' the same order: restore the remembered gallery entry, show one scroll viewer and hide the
    ''' other eight, then show the category's ribbon tab and stack panel.
    ''' </summary>
    Private Sub RibbonTLP_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles RibbonTLP.SelectionChanged

        ' Stays empty when AddedItems has no entry, and the Try below then leaves the handler
        ' before any panel changes.
        Dim strSelectionTyp As String = ""

        ' A change that only removes items, with nothing added, makes AddedItems(0) throw; the
        ' handler treats that as nothing to do.
        Try
            strSelectionTyp = e.AddedItems(0).GetType().Name
        Catch
            Exit Sub
        End Try

        ' SelectionChanged is a routed event, so selection changes from selectors nested inside
        ' the ribbon can bubble up to this handler as well; only changes whose first added item is
        ' a RibbonTab are handled.
        If strSelectionTyp = "RibbonTab" Then


            Dim ribtab As New RibbonTab
            Dim tinIni As New clsINI()

            ' The new RibbonTab created on the line above is replaced at once by the tab that was
            ' actually selected, and that tab's Tag picks the branch.
            ribtab = e.AddedItems(0)

            Select Case ribtab.Tag

                ' Every branch from here to "Gas" differs only in which category's INI key,
                ' gallery, scroll viewer, ribbon tab and stack panel it uses.
                Case "Alle" ' Abkürzung von All = Alle

                    ' Reads the subfolder name last stored for this category from the local INI
                    ' file. The module-level field is refreshed too, so later code sees the same
                    ' value the gallery is about to get.
                    strBrowserFamilyLeisteAlle = tinIni.Browser_ProgrammPath_FamilyLeisteAlle(strBrowserLokalINIPath)

                    ' An empty name means no folder was stored yet, so the gallery keeps whatever
                    ' selection it already has.
                    If Not strBrowserFamilyLeisteAlle = "" Then
                        ' The folder path joins the family root from the global INI,
                        ' strTrennzeichen and the stored name. For example, a root of C:\Fam and a
                        ' stored name Rohr check C:\Fam + strTrennzeichen + Rohr. A stored name
                        ' whose folder was deleted or renamed is skipped without a message.
                        If Directory.Exists(tinIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & strBrowserFamilyLeisteAlle) Then
                            Try
                                Try
                                    ' Setting SelectedItem raises RibGaBibAlle_SelectionChanged,
                                    ' which writes the name back and loads the families. If the
                                    ' same name is already selected, no change event fires and the
                                    ' families are not reloaded. Exceptions thrown inside that
                                    ' handler during the assignment are shown in a message box
                                    ' here.
                                    RibGaBibAlle.SelectedItem = strBrowserFamilyLeisteAlle
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        End If
                    End If

                    ' Exactly one of the nine scroll viewers stays visible, so each branch must
                    ' set all nine. A viewer added later has to be collapsed in every other
                    ' branch.
                    ScrollViewerAlle.Visibility = Visibility.Visible
                    ScrollViewerAr.Visibility = Visibility.Collapsed
                    ScrollViewerHeizung.Visibility = Visibility.Collapsed
                    ScrollViewerLuft.Visibility = Visibility.Collapsed
                    ScrollViewerWasser.Visibility = Visibility.Collapsed
                    ScrollViewerElektro.Visibility = Visibility.Collapsed
                    ScrollViewerGas.Visibility = Visibility.Collapsed
                    ScrollViewerRevitFamily.Visibility = Visibility.Collapsed
                    ScrollViewerTool.Visibility = Visibility.Collapsed

                    ' Any exception from these two lines is ignored. For example, if mywpfJalvoLor
                    ' is Nothing, the first line throws, and the stack panel line after it is
                    ' skipped as well.
                    Try
                        mywpfJalvoLor.RibbonTabAlle.Visibility = Visibility.Visible
                        StackPanelAlle.Visibility = Visibility.Visible
                    Catch

                    End Try

                ' Same sequence as "Alle", using the Ar INI key, RibGaBibAr and the Ar panels. The
                ' gallery assignment leads into RibGaBibAr_SelectionChanged.
                Case "Ar"

                    strBrowserFamilyLeisteAr = tinIni.Browser_ProgrammPath_FamilyLeisteAr(strBrowserLokalINIPath)
                    If Not strBrowserFamilyLeisteAr = "" Then
                        If Directory.Exists(tinIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & strBrowserFamilyLeisteAr) Then
                            Try
                                Try
                                    RibGaBibAr.SelectedItem = strBrowserFamilyLeisteAr
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        End If
                    End If

                    ScrollViewerAlle.Visibility = Visibility.Collapsed
                    ScrollViewerAr.Visibility = Visibility.Visible
                    ScrollViewerHeizung.Visibility = Visibility.Collapsed
                    ScrollViewerLuft.Visibility = Visibility.Collapsed
                    ScrollViewerWasser.Visibility = Visibility.Collapsed
                    ScrollViewerElektro.Visibility = Visibility.Collapsed
                    ScrollViewerGas.Visibility = Visibility.Collapsed
                    ScrollViewerRevitFamily.Visibility = Visibility.Collapsed
                    ScrollViewerTool.Visibility = Visibility.Collapsed
                    Try
                        mywpfJalvoLor.RibbonTabAr.Visibility = Visibility.Visible
                        StackPanelAr.Visibility = Visibility.Visible
                    Catch

                    End Try

                ' Same sequence for Heizung. The gallery assignment runs
                ' RibGaBibHeizung_SelectionChanged.
                Case "Heizung"

                    strBrowserFamilyLeisteHeizung = tinIni.Browser_ProgrammPath_FamilyLeisteHeizung(strBrowserLokalINIPath)
                    If Not strBrowserFamilyLeisteHeizung = "" Then
                        If Directory.Exists(tinIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & strBrowserFamilyLeisteHeizung) Then
                            Try
                                Try
                                    RibGaBibHeizung.SelectedItem = strBrowserFamilyLeisteHeizung
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        End If
                    End If

                    ScrollViewerAlle.Visibility = Visibility.Collapsed
                    ScrollViewerAr.Visibility = Visibility.Collapsed
                    ScrollViewerHeizung.Visibility = Visibility.Visible
                    ScrollViewerLuft.Visibility = Visibility.Collapsed
                    ScrollViewerWasser.Visibility = Visibility.Collapsed
                    ScrollViewerElektro.Visibility = Visibility.Collapsed
                    ScrollViewerGas.Visibility = Visibility.Collapsed
                    ScrollViewerRevitFamily.Visibility = Visibility.Collapsed
                    ScrollViewerTool.Visibility = Visibility.Collapsed
                    Try
                        mywpfJalvoLor.RibbonTabHeizung.Visibility = Visibility.Visible
                        StackPanelHeizung.Visibility = Visibility.Visible
                    Catch

                    End Try

                ' Same sequence for Luft. The gallery assignment runs
                ' RibGaBibLuft_SelectionChanged.
                Case "Luft"

                    strBrowserFamilyLeisteLuft = tinIni.Browser_ProgrammPath_FamilyLeisteLuft(strBrowserLokalINIPath)
                    If Not strBrowserFamilyLeisteLuft = "" Then
                        If Directory.Exists(tinIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & strBrowserFamilyLeisteLuft) Then
                            Try
                                Try
                                    RibGaBibLuft.SelectedItem = strBrowserFamilyLeisteLuft
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        End If
                    End If

                    ScrollViewerAlle.Visibility = Visibility.Collapsed
                    ScrollViewerAr.Visibility = Visibility.Collapsed
                    ScrollViewerHeizung.Visibility = Visibility.Collapsed
                    ScrollViewerLuft.Visibility = Visibility.Visible
                    ScrollViewerWasser.Visibility = Visibility.Collapsed
                    ScrollViewerElektro.Visibility = Visibility.Collapsed
                    ScrollViewerGas.Visibility = Visibility.Collapsed
                    ScrollViewerRevitFamily.Visibility = Visibility.Collapsed
                    ScrollViewerTool.Visibility = Visibility.Collapsed
                    Try
                        mywpfJalvoLor.RibbonTabLuft.Visibility = Visibility.Visible
                        StackPanelLuft.Visibility = Visibility.Visible
                    Catch

                    End Try

                ' Same sequence for Wasser, with its own INI key, RibGaBibWasser and the Wasser
                ' panels.
                Case "Wasser"

                    strBrowserFamilyLeisteWasser = tinIni.Browser_ProgrammPath_FamilyLeisteWasser(strBrowserLokalINIPath)
                    If Not strBrowserFamilyLeisteWasser = "" Then
                        If Directory.Exists(tinIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & strBrowserFamilyLeisteWasser) Then
                            Try
                                Try
                                    RibGaBibWasser.SelectedItem = strBrowserFamilyLeisteWasser
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        End If
                    End If

                    ScrollViewerAlle.Visibility = Visibility.Collapsed
                    ScrollViewerAr.Visibility = Visibility.Collapsed
                    ScrollViewerHeizung.Visibility = Visibility.Collapsed
                    ScrollViewerLuft.Visibility = Visibility.Collapsed
                    ScrollViewerWasser.Visibility = Visibility.Visible
                    ScrollViewerElektro.Visibility = Visibility.Collapsed
                    ScrollViewerGas.Visibility = Visibility.Collapsed
                    ScrollViewerRevitFamily.Visibility = Visibility.Collapsed
                    ScrollViewerTool.Visibility = Visibility.Collapsed
                    Try
                        mywpfJalvoLor.RibbonTabWasser.Visibility = Visibility.Visible
                        StackPanelWasser.Visibility = Visibility.Visible
                    Catch

                    End Try

                ' Same sequence for Elektro, with its own INI key, RibGaBibElektro and the Elektro
                ' panels.
                Case "Elektro"

                    strBrowserFamilyLeisteElektro = tinIni.Browser_ProgrammPath_FamilyLeisteElektro(strBrowserLokalINIPath)
                    If Not strBrowserFamilyLeisteElektro = "" Then
                        If Directory.Exists(tinIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & strBrowserFamilyLeisteElektro) Then
                            Try
                                Try
                                    RibGaBibElektro.SelectedItem = strBrowserFamilyLeisteElektro
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        End If
                    End If

                    ScrollViewerAlle.Visibility = Visibility.Collapsed
                    ScrollViewerAr.Visibility = Visibility.Collapsed
                    ScrollViewerHeizung.Visibility = Visibility.Collapsed
                    ScrollViewerLuft.Visibility = Visibility.Collapsed
                    ScrollViewerWasser.Visibility = Visibility.Collapsed
                    ScrollViewerElektro.Visibility = Visibility.Visible
                    ScrollViewerGas.Visibility = Visibility.Collapsed
                    ScrollViewerRevitFamily.Visibility = Visibility.Collapsed
                    ScrollViewerTool.Visibility = Visibility.Collapsed
                    Try
                        mywpfJalvoLor.RibbonTabElektro.Visibility = Visibility.Visible
                        StackPanelElektro.Visibility = Visibility.Visible
                    Catch

                    End Try

                ' Same sequence for Gas, with its own INI key, RibGaBibGas and the Gas panels.
                Case "Gas"

                    strBrowserFamilyLeisteGas = tinIni.Browser_ProgrammPath_FamilyLeisteGas(strBrowserLokalINIPath)
                    If Not strBrowserFamilyLeisteGas = "" Then
                        If Directory.Exists(tinIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & strBrowserFamilyLeisteGas) Then
                            Try
                                Try
                                    RibGaBibGas.SelectedItem = strBrowserFamilyLeisteGas
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        End If
                    End If

                    ScrollViewerAlle.Visibility = Visibility.Collapsed
                    ScrollViewerAr.Visibility = Visibility.Collapsed
                    ScrollViewerHeizung.Visibility = Visibility.Collapsed
                    ScrollViewerLuft.Visibility = Visibility.Collapsed
                    ScrollViewerWasser.Visibility = Visibility.Collapsed
                    ScrollViewerElektro.Visibility = Visibility.Collapsed
                    ScrollViewerGas.Visibility = Visibility.Visible
                    ScrollViewerRevitFamily.Visibility = Visibility.Collapsed
                    ScrollViewerTool.Visibility = Visibility.Collapsed
                    Try
                        mywpfJalvoLor.RibbonTabGas.Visibility = Visibility.Visible
                        StackPanelGas.Visibility = Visibility.Visible
                    Catch

                    End Try

                ' This branch has no stored gallery folder. Its content is built by
                ' subRevitFamilyExpanderLoad instead.
                Case "RevitFamily"
                    ' Loads the Revit family expanders only on the first visit while
                    ' bolErsterStart is True. The flag is cleared before the load, so a load that
                    ' throws is not retried on later visits, and the exception leaves this handler
                    ' uncaught.
                    If bolErsterStart = True Then
                        bolErsterStart = False
                        subRevitFamilyExpanderLoad()
                    End If
                    ScrollViewerAlle.Visibility = Visibility.Collapsed
                    ScrollViewerAr.Visibility = Visibility.Collapsed
                    ScrollViewerHeizung.Visibility = Visibility.Collapsed
                    ScrollViewerLuft.Visibility = Visibility.Collapsed
                    ScrollViewerWasser.Visibility = Visibility.Collapsed
                    ScrollViewerElektro.Visibility = Visibility.Collapsed
                    ScrollViewerGas.Visibility = Visibility.Collapsed
                    ScrollViewerRevitFamily.Visibility = Visibility.Visible
                    ScrollViewerTool.Visibility = Visibility.Collapsed
                    Try
                        mywpfJalvoLor.RibbonTabRevitFamily.Visibility = Visibility.Visible
                        StackPanelRevitFamily.Visibility = Visibility.Visible
                    Catch

                    End Try

                ' The Tool branch changes only the scroll viewers and the search box. It sets no
                ' ribbon tab or stack panel visibility, and reads nothing from the INI files.
                Case "Tool"
                    ScrollViewerAlle.Visibility = Visibility.Collapsed
                    ScrollViewerAr.Visibility = Visibility.Collapsed
                    ScrollViewerHeizung.Visibility = Visibility.Collapsed
                    ScrollViewerLuft.Visibility = Visibility.Collapsed
                    ScrollViewerWasser.Visibility = Visibility.Collapsed
                    ScrollViewerElektro.Visibility = Visibility.Collapsed
                    ScrollViewerGas.Visibility = Visibility.Collapsed
                    ScrollViewerRevitFamily.Visibility = Visibility.Collapsed
                    ScrollViewerTool.Visibility = Visibility.Visible
                    ' Selects all of the existing search text, so whatever the user types next
                    ' replaces the previous search term.
                    txtToolsuchen.SelectAll()

            End Select


        End If


    End Sub

    ''' <summary>
    ''' Runs when the Alle gallery selection changes, whether the user picked an entry or
    ''' RibbonTLP_SelectionChanged restored one. It persists the choice and then loads that folder's
    ''' families.
    ''' </summary>
    Private Sub RibGaBibAlle_SelectionChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles RibGaBibAlle.SelectionChanged
        Dim tinIni As New clsINI()

        ' SelectedValue is an Object compared against a string, so Nothing also counts as equal to
        ' "". A cleared selection therefore shows strDialog2 too, and nothing is saved or loaded.
        If Not RibGaBibAlle.SelectedValue = "" Then
        Else
            System.Windows.Forms.MessageBox.Show(strDialog2)
            Exit Sub
        End If

        ' Kept in the module-level field so the tab handler and the INI stay in step with the
        ' gallery.
        strBrowserFamilyLeisteAlle = RibGaBibAlle.SelectedValue


        ' Writes through the parameterised INI property into the local INI file. The next time the
        ' Alle tab is selected, this stored name is read back and used to restore the gallery
        ' entry.
        tinIni.Browser_ProgrammPath_FamilyLeisteAlle(strBrowserLokalINIPath) = strBrowserFamilyLeisteAlle

        ' The path is built the same way the tab handler checks it: global family root, then
        ' strTrennzeichen, then the chosen name. The DirectoryInfo is created without checking
        ' that the folder exists. "Alle" is the same key the ribbon tab uses as its Tag.
        subFamilyExpanderLoad(New DirectoryInfo(tinIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & RibGaBibAlle.SelectedValue), "Alle")

    End Sub

    ''' <summary>
    ''' Same persist-then-load sequence for the Ar gallery, using the Ar INI key and the "Ar"
    ''' category key for subFamilyExpanderLoad.
    ''' </summary>
    Private Sub RibGaBibAr_SelectionChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles RibGaBibAr.SelectionChanged
        Dim tinIni As New clsINI()

        If Not RibGaBibAr.SelectedValue = "" Then
        Else
            System.Windows.Forms.MessageBox.Show(strDialog2)
            Exit Sub
        End If

        strBrowserFamilyLeisteAr = RibGaBibAr.SelectedValue

        tinIni.Browser_ProgrammPath_FamilyLeisteAr(strBrowserLokalINIPath) = strBrowserFamilyLeisteAr

        subFamilyExpanderLoad(New DirectoryInfo(tinIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & RibGaBibAr.SelectedValue), "Ar")

    End Sub

    ''' <summary>
    ''' Same persist-then-load sequence for the Heizung gallery. An empty or cleared selection shows
    ''' strDialog2 and changes nothing.
    ''' </summary>
    Private Sub RibGaBibHeizung_SelectionChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles RibGaBibHeizung.SelectionChanged

        Dim tinIni As New clsINI()

        If Not RibGaBibHeizung.SelectedValue = "" Then
        Else
            System.Windows.Forms.MessageBox.Show(strDialog2)
            Exit Sub
        End If

        strBrowserFamilyLeisteHeizung = RibGaBibHeizung.SelectedValue

        tinIni.Browser_ProgrammPath_FamilyLeisteHeizung(strBrowserLokalINIPath) = strBrowserFamilyLeisteHeizung

        subFamilyExpanderLoad(New DirectoryInfo(tinIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & RibGaBibHeizung.SelectedValue), "Heizung")
    End Sub

    ''' <summary>
    ''' Same persist-then-load sequence for the Luft gallery. The name is saved to the Luft INI key
    ''' before the families are loaded under the "Luft" category key.
    ''' </summary>
    Private Sub RibGaBibLuft_SelectionChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles RibGaBibLuft.SelectionChanged

        Dim tinIni As New clsINI()

        If Not RibGaBibLuft.SelectedValue = "" Then
        Else
            System.Windows.Forms.MessageBox.Show(strDialog2)
            Exit Sub
        End If

        strBrowserFamilyLeisteLuft = RibGaBibLuft.SelectedValue

        tinIni.Browser_ProgrammPath_FamilyLeisteLuft(strBrowserLokalINIPath) = strBrowserFamilyLeisteLuft

        subFamilyExpanderLoad(New DirectoryInfo(tinIni.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & RibGaBibLuft.SelectedValue), "Luft")
    End Sub

#End Region


End Class
