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

    Friend WithEvents lblSystemOffset02B As System.Windows.Controls.TextBlock
    Friend WithEvents tabSystemOffset03 As System.Windows.Controls.TabItem
    Friend WithEvents lblSystemRaster03 As System.Windows.Controls.TextBlock
    Friend WithEvents lblSystemOffset3Copy As System.Windows.Controls.TextBlock
    Friend WithEvents lblSystemOffset03H As System.Windows.Controls.TextBlock
    Friend WithEvents lblSystemOffset03B As System.Windows.Controls.TextBlock
    Friend WithEvents tabSystemOffset04 As System.Windows.Controls.TabItem
    Friend WithEvents lblSystemRaster04 As System.Windows.Controls.TextBlock
    Friend WithEvents lblSystemOffset4Copy As System.Windows.Controls.TextBlock
    Friend WithEvents lblSystemOffset04H As System.Windows.Controls.TextBlock
    Friend WithEvents lblSystemOffset04B As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' Friend makes these controls reachable from any code in the same assembly, not just this
    ''' window. Renaming or removing one can therefore break callers outside this partial class.
    ''' </summary>
    Friend WithEvents lblSystemSave As System.Windows.Controls.TextBlock
    Friend WithEvents cmdSystemSave As System.Windows.Controls.Button
    Friend WithEvents GridButton As System.Windows.Controls.Grid
    Friend WithEvents lblSystemOffsetDoor As System.Windows.Controls.TextBlock
    Friend WithEvents cmdStartLeft As System.Windows.Controls.Button
    Friend WithEvents lblStartLeft As System.Windows.Controls.TextBlock
    Friend WithEvents cmdStartRight As System.Windows.Controls.Button
    Friend WithEvents lblStartRight As System.Windows.Controls.TextBlock
    Friend WithEvents cmdSystemReplace As System.Windows.Controls.Button
    Friend WithEvents lblSystemReplace As System.Windows.Controls.TextBlock
    Friend WithEvents cmdCancel As System.Windows.Controls.Button
    Friend WithEvents lblCancel As System.Windows.Controls.TextBlock

#End Region

End Class
