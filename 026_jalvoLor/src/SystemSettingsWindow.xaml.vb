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

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SystemSettingsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Not declared WithEvents, so no Handles clause can bind to this panel. Handlers for it must
    ''' be attached with AddHandler. It stays Nothing until assigned.
    ''' </summary>
    Private wpSystemFrame As System.Windows.Controls.WrapPanel
    ''' <summary>
    ''' A String field defaults to Nothing, not an empty string, so any read before the first
    ''' assignment must allow for Nothing.
    ''' </summary>
    Private strSystemFrame As String

    ''' <summary>
    ''' This field has the window's own type. Handles clauses that name it fire only for the
    ''' instance assigned to it, and only after that assignment.
    ''' </summary>
    Friend WithEvents wpfTinELSwitchGroup As SystemSettingsWindow
    ''' <summary>
    ''' Every Friend WithEvents field is visible across the assembly. Assigning a new control moves
    ''' each Handles method bound to the field onto that control, and assigning Nothing drops those
    ''' handlers.
    ''' </summary>
    Friend WithEvents TabELSwitchGroup As System.Windows.Controls.TabControl
    Friend WithEvents TabSettings As System.Windows.Controls.TabItem
    Friend WithEvents lblTabSetting As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' The five settings rows each declare the same six controls, suffixed 1 to 5: heading, show
    ''' check box, group label, name combo box, text label and text box. A given suffix names the
    ''' same row in all six.
    ''' </summary>
    Friend WithEvents grbTabSettingsSystem1 As System.Windows.Controls.TextBlock
    Friend WithEvents chkSystemShow1 As System.Windows.Controls.CheckBox
    Friend WithEvents lblFamilyGroupSystem1 As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemName1 As System.Windows.Controls.ComboBox
    Friend WithEvents lblSystemText1 As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemText1 As System.Windows.Controls.TextBox
    Friend WithEvents grbTabSettingsSystem2 As System.Windows.Controls.TextBlock
    Friend WithEvents chkSystemShow2 As System.Windows.Controls.CheckBox
    Friend WithEvents lblFamilyGroupSystem2 As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemName2 As System.Windows.Controls.ComboBox
    Friend WithEvents lblSystemText2 As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemText2 As System.Windows.Controls.TextBox
    Friend WithEvents grbTabSettingsSystem3 As System.Windows.Controls.TextBlock
    Friend WithEvents chkSystemShow3 As System.Windows.Controls.CheckBox
    Friend WithEvents lblFamilyGroupSystem3 As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemName3 As System.Windows.Controls.ComboBox
    Friend WithEvents lblSystemText3 As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemText3 As System.Windows.Controls.TextBox
    Friend WithEvents grbTabSettingsSystem4 As System.Windows.Controls.TextBlock
    Friend WithEvents chkSystemShow4 As System.Windows.Controls.CheckBox
    Friend WithEvents lblFamilyGroupSystem4 As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemName4 As System.Windows.Controls.ComboBox
    Friend WithEvents lblSystemText4 As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemText4 As System.Windows.Controls.TextBox
    Friend WithEvents grbTabSettingsSystem5 As System.Windows.Controls.TextBlock
    Friend WithEvents chkSystemShow5 As System.Windows.Controls.CheckBox
    Friend WithEvents lblFamilyGroupSystem5 As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemName5 As System.Windows.Controls.ComboBox
    Friend WithEvents lblSystemText5 As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemText5 As System.Windows.Controls.TextBox
    Friend WithEvents TabSystem As System.Windows.Controls.TabItem
    ''' <summary>
    ''' The five system choices are ToggleButtons, each paired with an image and a label of the same
    ''' suffix. A ToggleButton keeps its own checked state, and nothing declared here groups them so
    ''' that only one can be checked.
    ''' </summary>
    Friend WithEvents cmdSystem1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgSystem1 As System.Windows.Controls.Image
    Friend WithEvents lblSystem1 As System.Windows.Controls.TextBlock
    Friend WithEvents cmdSystem2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgSystem2 As System.Windows.Controls.Image
    Friend WithEvents lblSystem2 As System.Windows.Controls.TextBlock
    Friend WithEvents cmdSystem3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgSystem3 As System.Windows.Controls.Image
    Friend WithEvents lblSystem3 As System.Windows.Controls.TextBlock
    Friend WithEvents cmdSystem4 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgSystem4 As System.Windows.Controls.Image
    Friend WithEvents lblSystem4 As System.Windows.Controls.TextBlock
    Friend WithEvents cmdSystem5 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgSystem5 As System.Windows.Controls.Image
    Friend WithEvents lblSystem5 As System.Windows.Controls.TextBlock
    Friend WithEvents cmdSGIDSync As System.Windows.Controls.Button
    Friend WithEvents lblSGIDSync As System.Windows.Controls.TextBlock
    Friend WithEvents grbTabSystem As System.Windows.Controls.TextBlock
    Friend WithEvents stkSystem As System.Windows.Controls.StackPanel
    Friend WithEvents lblSystemSearch As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemSearch As System.Windows.Controls.ComboBox
    Friend WithEvents cmdSystemSearchDel As System.Windows.Controls.Button
    Friend WithEvents cmdSystemCopy As System.Windows.Controls.Button
    Friend WithEvents lblSystemCopy As System.Windows.Controls.TextBlock
    Friend WithEvents lblSystemOffsetGround As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemOffsetGround As System.Windows.Controls.TextBox
    Friend WithEvents lblSystemFrame As System.Windows.Controls.TextBlock
    Friend WithEvents stkSystemFrame As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' The four offset tabs each declare the same eight controls: tab item, offset text, scroll
    ''' viewer, raster label and text, H and B combo boxes, and grid. These use the suffix 01 to 04.
    ''' The copy button and its label use 1 to 4 with no leading zero instead, as in
    ''' cmdSystemOffset1Copy beside txtSystemOffset01.
    ''' </summary>
    Friend WithEvents tabSystemOffset As System.Windows.Controls.TabControl
    Friend WithEvents tabSystemOffset01 As System.Windows.Controls.TabItem
    Friend WithEvents txtSystemOffset01 As System.Windows.Controls.TextBox
    Friend WithEvents scrSystemOffset01 As System.Windows.Controls.ScrollViewer
    Friend WithEvents lblSystemRaster01 As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemYRaster01 As System.Windows.Controls.TextBox
    Friend WithEvents cmdSystemOffset1Copy As System.Windows.Controls.Button
    Friend WithEvents lblSystemOffset1Copy As System.Windows.Controls.TextBlock
    Friend WithEvents lblSystemOffset01H As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemOffset01H As System.Windows.Controls.ComboBox
    Friend WithEvents lblSystemOffset01B As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemOffset01B As System.Windows.Controls.ComboBox
    Friend WithEvents gridSystemOffset01 As System.Windows.Controls.Grid
    Friend WithEvents tabSystemOffset02 As System.Windows.Controls.TabItem
    Friend WithEvents txtSystemOffset02 As System.Windows.Controls.TextBox
    Friend WithEvents scrSystemOffset02 As System.Windows.Controls.ScrollViewer
    Friend WithEvents lblSystemRaster02 As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemYRaster02 As System.Windows.Controls.TextBox
    Friend WithEvents cmdSystemOffset2Copy As System.Windows.Controls.Button
    Friend WithEvents lblSystemOffset2Copy As System.Windows.Controls.TextBlock
    Friend WithEvents lblSystemOffset02H As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemOffset02H As System.Windows.Controls.ComboBox
    Friend WithEvents lblSystemOffset02B As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemOffset02B As System.Windows.Controls.ComboBox
    Friend WithEvents gridSystemOffset02 As System.Windows.Controls.Grid
    Friend WithEvents tabSystemOffset03 As System.Windows.Controls.TabItem
    Friend WithEvents txtSystemOffset03 As System.Windows.Controls.TextBox
    Friend WithEvents scrSystemOffset03 As System.Windows.Controls.ScrollViewer
    Friend WithEvents lblSystemRaster03 As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemYRaster03 As System.Windows.Controls.TextBox
    Friend WithEvents cmdSystemOffset3Copy As System.Windows.Controls.Button
    Friend WithEvents lblSystemOffset3Copy As System.Windows.Controls.TextBlock
    Friend WithEvents lblSystemOffset03H As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemOffset03H As System.Windows.Controls.ComboBox
    Friend WithEvents lblSystemOffset03B As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemOffset03B As System.Windows.Controls.ComboBox
    Friend WithEvents gridSystemOffset03 As System.Windows.Controls.Grid
    Friend WithEvents tabSystemOffset04 As System.Windows.Controls.TabItem
    Friend WithEvents txtSystemOffset04 As System.Windows.Controls.TextBox
    Friend WithEvents scrSystemOffset04 As System.Windows.Controls.ScrollViewer
    Friend WithEvents lblSystemRaster04 As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemYRaster04 As System.Windows.Controls.TextBox
    Friend WithEvents cmdSystemOffset4Copy As System.Windows.Controls.Button
    Friend WithEvents lblSystemOffset4Copy As System.Windows.Controls.TextBlock
    Friend WithEvents lblSystemOffset04H As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemOffset04H As System.Windows.Controls.ComboBox
    Friend WithEvents lblSystemOffset04B As System.Windows.Controls.TextBlock
    Friend WithEvents cboSystemOffset04B As System.Windows.Controls.ComboBox
    Friend WithEvents gridSystemOffset04 As System.Windows.Controls.Grid
    Friend WithEvents lblSystemSave As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemSave As System.Windows.Controls.TextBox
    Friend WithEvents cmdSystemSave As System.Windows.Controls.Button
    Friend WithEvents scrSystemSymbol As System.Windows.Controls.ScrollViewer
    ''' <summary>
    ''' Named stkSystemSymbole, not stkSystemSymbol, so any reference to it must use this spelling.
    ''' </summary>
    Friend WithEvents stkSystemSymbole As System.Windows.Controls.StackPanel
    Friend WithEvents GridButton As System.Windows.Controls.Grid
    ''' <summary>
    ''' The alignment choices are ToggleButtons that hold a checked state. The start side controls
    ''' below are plain Buttons with no state of their own.
    ''' </summary>
    Friend WithEvents cmdSystemAdjustmentLeft As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents cmdSystemAdjustmentCenter As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblSystemOffsetDoor As System.Windows.Controls.TextBlock
    Friend WithEvents txtSystemOffsetDoor As System.Windows.Controls.TextBox
    Friend WithEvents cmdStartLeft As System.Windows.Controls.Button
    Friend WithEvents lblStartLeft As System.Windows.Controls.TextBlock
    Friend WithEvents cmdStartRight As System.Windows.Controls.Button
    Friend WithEvents lblStartRight As System.Windows.Controls.TextBlock
    Friend WithEvents cmdSystemReplace As System.Windows.Controls.Button
    Friend WithEvents lblSystemReplace As System.Windows.Controls.TextBlock
    Friend WithEvents cmdCancel As System.Windows.Controls.Button
    Friend WithEvents lblCancel As System.Windows.Controls.TextBlock

End Class
