#Region "Imports"

Imports System
Imports System.Windows

Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Analysis
Imports Autodesk.Revit.Exceptions


Imports tinCommands.tinCom
Imports System.Windows.Threading
Imports System.Windows.Media.Effects


Imports DalroMex.MG_Node_Functions

#End Region

#Region "Definitionen"
Partial Public Class SystemSettingsWindow

    Inherits System.Windows.Window

#End Region

End Class
