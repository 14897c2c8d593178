' Nests inside the dockable-pane user control a comparer that orders DirectoryInfo objects by
' folder name alone, for nongeneric sorts such as Array.Sort.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.IO
Imports TinXML
Imports Microsoft.VisualBasic
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.ApplicationServices
Imports ADWindows = Autodesk.Windows
Imports TinINI
Imports TinCAD
Imports System.IO.Path
Imports System.IO.Directory
Imports System.Collections
Imports System.Windows
Imports System.Collections.Generic
Imports System.Windows.Threading

Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl
    Implements IDockablePaneProvider

#Region "Companent Connector einstellen"
#End Region

#Region "Bauteilbibliothek"

    Class myDirComparer
        Implements System.Collections.IComparer

        Function Compare(ByVal obj1 As Object, ByVal obj2 As Object) As Integer Implements System.Collections.IComparer.Compare
            ' Any argument that is not a DirectoryInfo makes CType throw InvalidCastException,
            ' while Nothing passes the cast but then fails when Name is read.
            Dim di1 As DirectoryInfo = CType(obj1, DirectoryInfo)
            Dim di2 As DirectoryInfo = CType(obj2, DirectoryInfo)

            ' Culture-sensitive, case-sensitive comparison of Name only, so same-named folders
            ' under different parents return 0.
            Return String.Compare(di1.Name, di2.Name)
        End Function
    End Class


#End Region

End Class
