''' <summary>
''' Holds a filial's name and its path as two plain, independently settable string properties.
''' </summary>
Public Class DataFilialFilter
    Public Property FilialName As String
    Public Property FilialPfad As String
End Class
