' Orders DirectoryInfo objects by folder name through a non-generic IComparer, so non-generic
' sorts can use it.
Imports System.Collections
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.SharePoint.Client
Imports wf = System.Windows.Forms

Partial Public Class SystemSettingsWindow
Inherits System.Windows.Window


Public Class myDirComparer
Implements IComparer

Public Overridable Function Compare(ByVal obj1 As Object, ByVal obj2 As Object) As Integer Implements IComparer.Compare

Dim spi1 As IO.DirectoryInfo
Dim spi2 As IO.DirectoryInfo
' Arguments that are not DirectoryInfo throw InvalidCastException; Nothing passes the cast but
' fails at .Name.
spi1 = CType(obj1, IO.DirectoryInfo)
spi2 = CType(obj2, IO.DirectoryInfo)
' Compares the culture-sensitive Name only, so same-named folders under different parents return
' 0.
Return String.Compare(spi1.Name, spi2.Name)
End Function

End Class

End Class
