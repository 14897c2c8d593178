Imports System.Net

Public Class clsFTP

    ''' <summary>
    ''' Downloads strURL to strLocalFile. On failure returns False and leaves the error text in strError.
    ''' </summary>
    Public Function funWebFileDownload(ByVal strURL As String, ByVal strLocalFile As String) As Boolean
        Try
            Using mwebClient As New WebClient
                mwebClient.DownloadFile(strURL, strLocalFile)
            End Using
            Return True
        Catch ex As Exception
            strError = ex.Message
            Return False
        End Try
    End Function

End Class
