' Event handlers for the control's library selectors, its tree right-click and its search button.
' Each of the three selector handlers does the same steps. It rejects an empty selection with a
' message and stores the chosen value in a field and in the local INI file. It then loads the
' matching folder under the global family path through subFamilyExpanderLoad. A preview
' right-click focuses the tree item under the pointer, and the search button hands off to
' subFamilySearch.
Imports System.Windows
Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Application = Autodesk.Revit.ApplicationServices.Application

Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl


    Private Sub RibGaBibWasser_SelectionChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles RibGaBibWasser.SelectionChanged

        Dim _tinINI As New clsINI

        ' An empty selection shows strDialog2 and returns before the field, the INI entry or the
        ' expander is touched.
        If RibGaBibWasser.SelectedValue = "" Then
            System.Windows.Forms.MessageBox.Show(strDialog2)
            Exit Sub
        End If


        strBrowserFamilyLeisteWasser = RibGaBibWasser.SelectedValue

        ' The selection is written to the local INI file, but the folder is read from the global
        ' INI path.
        _tinINI.Browser_ProgrammPath_FamilyLeisteWasser(strBrowserLokalINIPath) = strBrowserFamilyLeisteWasser

        ' The folder path is the global family path, then strTrennzeichen, then the selected
        ' value, with "Wasser" passed as the second argument.
        subFamilyExpanderLoad(New  _
       DirectoryInfo(_tinINI.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & RibGaBibWasser.SelectedValue), "Wasser")


    End Sub

    Private Sub RibGaBibElektro_SelectionChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles RibGaBibElektro.SelectionChanged

        Dim _tinINI As New clsINI

        If RibGaBibElektro.SelectedValue = "" Then
            System.Windows.Forms.MessageBox.Show(strDialog2)
            Exit Sub
        End If

        strBrowserFamilyLeisteElektro = RibGaBibElektro.SelectedValue
        _tinINI.Browser_ProgrammPath_FamilyLeisteElektro(strBrowserLokalINIPath) = strBrowserFamilyLeisteElektro

        ' Same steps as the Wasser handler, passing "Elektro".
        subFamilyExpanderLoad(New DirectoryInfo(_tinINI.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & RibGaBibElektro.SelectedValue), "Elektro")

    End Sub

    Private Sub RibGaBibGas_SelectionChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles RibGaBibGas.SelectionChanged

        Dim _tinINI As New clsINI


        If RibGaBibGas.SelectedValue = "" Then
            System.Windows.Forms.MessageBox.Show(strDialog2)
            Exit Sub
        End If

        strBrowserFamilyLeisteGas = RibGaBibGas.SelectedValue
        _tinINI.Browser_ProgrammPath_FamilyLeisteGas(strBrowserLokalINIPath) = strBrowserFamilyLeisteGas


        ' Same steps again, passing "Gas".
        subFamilyExpanderLoad(New DirectoryInfo(_tinINI.Browser_ProgrammPath_Family(strBrowserGlobalINIPath) & strTrennzeichen & RibGaBibGas.SelectedValue), "Gas")


    End Sub


    Private Sub TreeViewEtageOnPreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim tvi As System.Windows.Controls.TreeViewItem = SelectRightClick(e.OriginalSource)
        If tvi IsNot Nothing Then
            tvi.Focus()
            ' Marking the event handled stops further processing of this right-click once a tree
            ' item has taken focus.
            e.Handled = True
        End If
    End Sub

    Private Shared Function SelectRightClick(ByVal source As DependencyObject) As System.Windows.Controls.TreeViewItem
        ' This walks up the visual tree from the clicked element. If there is no TreeViewItem
        ' ancestor, the loop ends at Nothing, which is returned.
        While (source IsNot Nothing AndAlso Not TypeOf source Is System.Windows.Controls.TreeViewItem)
            source = System.Windows.Media.VisualTreeHelper.GetParent(source)
        End While
        Return source
    End Function

    Private Sub cmdToolsuchen_Click(sender As Object, e As RoutedEventArgs) Handles cmdToolsuchen.Click

        subFamilySearch()
    End Sub
End Class
