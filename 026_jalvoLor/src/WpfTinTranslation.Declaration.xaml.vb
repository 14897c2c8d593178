Imports System.Data.OleDb
Imports System.Windows.Markup
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB.Visual
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.UI.Events
Imports System.Windows
Imports System.Windows.Controls
Imports tin
Imports TinXMLtools
Imports Autodesk.Revit

Partial Public Class WpfTinTranslation
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

End Class
