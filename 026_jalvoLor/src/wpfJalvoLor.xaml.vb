Option Strict  Off
Option Explicit On


Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing
Imports tinCommands.frmFamilieImportieren
Imports Autodesk.Revit.Creation
Imports Autodesk.Revit.ApplicationServices
Imports System.Object
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports Microsoft.VisualBasic
Imports System.IO.Path
Imports TinINI64
Imports tinCommands
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl
    Implements IDockablePaneProvider

End Class
