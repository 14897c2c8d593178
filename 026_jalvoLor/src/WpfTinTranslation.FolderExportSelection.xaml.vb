' Lets the user pick a start folder, list every subfolder beneath it, and build a second list of
' chosen folder paths for export. The search fills CollectionFE, which the Loaded handler binds to
' LstFE. The select buttons copy each item's Name string from LstFE into LstFESelect. CmdFEToExcel
' is made visible when selecting leaves LstFESelect with entries, and hidden when clearing or
' removing empties it.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.SharePoint.Client
Imports System.Security.AccessControl
Imports System.ComponentModel
Imports System.Windows

Partial Public Class WpfTinTranslation
    Inherits System.Windows.Window

    ''' <summary>
    ''' Holds one DataPRB per subfolder found by the search, with Name set to that folder's full
    ''' path.
    ''' </summary>
    Public ReadOnly Property CollectionFE As ObservableCollection(Of DataPRB) = New ObservableCollection(Of DataPRB)
    Public ReadOnly Property CollectionPRB As ObservableCollection(Of DataPRB) = New ObservableCollection(Of DataPRB)
    Public ReadOnly Property CollectionParaPRB As ObservableCollection(Of DataPRB) = New ObservableCollection(Of DataPRB)

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub WpfTinTranslation_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        InitializeComponent()
        ' Because the lists are bound to these collections, later Clear and Add calls on the
        ' collections update the lists without resetting ItemsSource.
        LstPRB.ItemsSource = CollectionPRB
        LstFE.ItemsSource = CollectionFE
        LstParaPRB.ItemsSource = CollectionParaPRB
        CmdFamilyXMLToExcel.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub CmdClose_Click(sender As Object, e As RoutedEventArgs) Handles CmdClose.Click
        Me.Close()
    End Sub


    Private Sub CmdFEStartFolder_Click(sender As Object, e As RoutedEventArgs) Handles CmdFEStartFolder.Click
        Dim dlg As New System.Windows.Forms.FolderBrowserDialog

        ' The dialog starts in the public documents folder joined with strProjectBoxName.
        dlg.SelectedPath = "C:\Users\Public\Documents\" & strProjectBoxName
        If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            TxtFEStartFolder.Text = dlg.SelectedPath
        End If
    End Sub

    Private Sub CmdFEStartSearch_Click(sender As Object, e As RoutedEventArgs) Handles CmdFEStartSearch.Click
        ' An empty or missing start folder ends the search silently and keeps the previous
        ' results.
        If TxtFEStartFolder.Text = "" Then Exit Sub
        If Not Directory.Exists(TxtFEStartFolder.Text) Then Exit Sub
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        CollectionFE.Clear()

        Dim SearchDir As New DirectoryInfo(TxtFEStartFolder.Text)
        If Not SearchDir.Exists Then
            MsgBox(strDialog3)
            Exit Sub
        End If

        Try
            ' AllDirectories walks the whole tree, so a root holding A and A\B yields both paths.
            ' If the enumeration throws, only the message is shown and CollectionFE stays empty.
            For Each suchfile In Directory.GetDirectories(TxtFEStartFolder.Text, "*", SearchOption.AllDirectories)
                CollectionFE.Add(New DataPRB With {.Name = suchfile})
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub CmdFESelectAll_Click(sender As Object, e As RoutedEventArgs) Handles CmdFESelectAll.Click
        If LstFE.Items.Count = 0 Then Exit Sub
        For i = 0 To LstFE.Items.Count - 1
            ' Nothing checks for names already in LstFESelect, so pressing this twice lists every
            ' folder twice.
            LstFESelect.Items.Add(LstFE.Items.Item(i).Name) ' Add Name to ListBox
        Next
        If LstFESelect.Items.Count <> 0 Then
            CmdFEToExcel.Visibility = Windows.Visibility.Visible
        Else
            CmdFEToExcel.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub CmdFESelectAllOff_Click(sender As Object, e As RoutedEventArgs) Handles CmdFESelectAllOff.Click
        LstFESelect.Items.Clear()
        CmdFEToExcel.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub CmdFESelectOn_Click(sender As Object, e As RoutedEventArgs) Handles CmdFESelectOn.Click
        If LstFE.SelectedItems.Count = 0 Then Exit Sub
        For i = 0 To LstFE.SelectedItems.Count - 1
            LstFESelect.Items.Add(LstFE.SelectedItems.Item(i).Name) ' Add Name to ListBox
        Next
        If LstFESelect.Items.Count <> 0 Then
            CmdFEToExcel.Visibility = Windows.Visibility.Visible
        Else
            CmdFEToExcel.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub CmdFESelectOnOff_Click(sender As Object, e As RoutedEventArgs) Handles CmdFESelectOnOff.Click
        If LstFESelect.SelectedItems.Count > 0 Then
            ' Only the first selected entry is removed per click, even when several are selected.
            LstFESelect.Items.Remove(LstFESelect.SelectedItems.Item(0))
        End If
        ' The export button is hidden only once the selection list is empty.
        If LstFESelect.Items.Count = 0 Then
            CmdFEToExcel.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

End Class
