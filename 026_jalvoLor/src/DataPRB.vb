' DataPRB is a plain record of name, image and display strings. FileSearcher collects FileInfo
' objects that match a filter, optionally going down into subdirectories. Search clears the
' earlier results, stores the recursion flag and starts SearchDirectory, which walks the tree
' depth-first and appends to the shared Matches list.
Imports System.IO

Public Class DataPRB
    Public Property Name As String
    Public Property Image As String
    Public Property DisplayName As String
    Public Property DisplayPath As String

End Class

Public Class FileSearcher
    Private _Matches As ArrayList = New ArrayList()

    Public ReadOnly Property Matches() As ArrayList
        Get
            Return Me._Matches
        End Get
    End Property

    Private _FileFilter As String
    Public Property FileFilter() As String
        Get
            Return Me._FileFilter
        End Get
        Set(ByVal value As String)
            Me._FileFilter = value
        End Set
    End Property

    Public Sub New(fileFilter As String)
        Me.FileFilter = fileFilter
    End Sub

    Private _Recursive As Boolean
    Public Sub Search(startingPath As String, recursive As Boolean)
        ' Matches always returns this same list, so any caller holding it sees it emptied.
        Me.Matches.Clear()
        Me._Recursive = recursive

        Me.SearchDirectory(New DirectoryInfo(startingPath))
    End Sub

    ''' <summary>
    ''' Called directly, it uses the recursion flag from the last Search (False before any) and
    ''' appends without clearing.
    ''' </summary>
    Public Sub SearchDirectory(dir As DirectoryInfo)
        For Each file In dir.GetFiles(Me.FileFilter)
            Me._Matches.Add(file)
        Next

        If Me._Recursive Then
            For Each direc In dir.GetDirectories()
                ' Only the recursive call is guarded. A folder that denies access is skipped with
                ' its whole subtree, while errors on the starting directory are passed to the
                ' caller.
                Try
                    Me.SearchDirectory(direc)
                Catch ex As UnauthorizedAccessException
                    'This exception will get called if the user 
                    'doesn't have permission to read file info
                    'from a directory
                End Try
            Next
        End If
    End Sub
End Class
