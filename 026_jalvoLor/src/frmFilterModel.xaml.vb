' Carries one tab's filter state: its name, a text-valued on setting, and ten independent boolean
' filter flags.
Imports System.Windows.Controls

Public Class DataTabFilter
    Public Property TabName As String
    Public Property TabOn As String
    ''' <summary>
    ''' The ten flags are separate numbered properties, not a collection, so each must be read or
    ''' set by its own name.
    ''' </summary>
    Public Property TabFilter00 As Boolean
    Public Property TabFilter01 As Boolean
    Public Property TabFilter02 As Boolean
    Public Property TabFilter03 As Boolean
    Public Property TabFilter04 As Boolean
    Public Property TabFilter05 As Boolean
    Public Property TabFilter06 As Boolean
    Public Property TabFilter07 As Boolean
    Public Property TabFilter08 As Boolean
    Public Property TabFilter09 As Boolean

End Class
