Imports System
Imports Microsoft.Win32

Imports System.Windows
Imports System.Windows.Controls


Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl
    Implements Autodesk.Revit.UI.IDockablePaneProvider


#Region "RibbonMenue"

   

#End Region

#Region "StackPanel"


#End Region

#Region "Revit Tool - Suche"


#End Region

End Class
