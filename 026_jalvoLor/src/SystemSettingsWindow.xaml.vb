' Declares this partial WPF window class with a single private string field, importing the Revit
' UI and DB namespaces only when exactly one of the listed Revit build symbols is defined.
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports System.Windows
Imports Microsoft.Win32
Imports tinCommands
#If Revit2016 Then
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
#ElseIf Revit2017 Then
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
#ElseIf Revit2018 Then
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
#ElseIf Revit2019 Then
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
#ElseIf Revit2020 Then
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
#ElseIf Revit2021 Then
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
#ElseIf Revit2023 Then
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
#End If

Partial Public Class SystemSettingsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Holds per-window instance text, starting as Nothing until some code assigns it.
    ''' </summary>
    Private strSystemFrame As String

End Class
