Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.SharePoint.Client.Runtime
Imports Microsoft.Win32

Imports RDB = Autodesk.Revit.DB
Imports RUI = Autodesk.Revit.UI
Imports RAPP = Autodesk.Revit.ApplicationServices

Imports Microsoft.SharePoint.Client
Imports cBrowserView = jalvoLor.CADBrowserView

Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl
    Implements RUI.IDockablePaneProvider

    ' Control Events

End Class
