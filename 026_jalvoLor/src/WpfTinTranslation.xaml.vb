' Declares, as a WPF window, one field for each named control: a title, a tab control with five
' named TabItem fields for folder and Excel export and import, and a close button. Each field is
' Friend and WithEvents, so a method with a Handles clause on that field gets its events, and
' assigning a new control to the field moves those handlers to it. The class inherits Window and
' implements IComponentConnector, the WPF interface through which named XAML elements are assigned
' to such fields. Fields are declared in groups that follow the tabs, and each group is marked by
' a name prefix.
Imports System.Collections.ObjectModel

Imports Microsoft.SharePoint.Client

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class WpfTinTranslation
    Inherits Global.System.Windows.Window
    Implements Global.System.Windows.Markup.IComponentConnector



    ''' <summary>
    ''' LblTitel and GrbTitel are both TextBlock, not Label or GroupBox, so their text is set
    ''' through the Text property rather than Content.
    ''' </summary>
    Friend WithEvents LblTitel As Global.System.Windows.Controls.TextBlock

    Friend WithEvents GrbTitel As Global.System.Windows.Controls.TextBlock

    ''' <summary>
    ''' TabTranslation is the only TabControl field, and the five TabItem fields below mark where
    ''' each tab's group of fields begins.
    ''' </summary>
    Friend WithEvents TabTranslation As Global.System.Windows.Controls.TabControl

    ''' <summary>
    ''' The FE-prefixed fields after TabFolderExport form one flow: pick a start folder, search,
    ''' choose entries, then export to Excel with a status text block and an error text block.
    ''' </summary>
    Friend WithEvents TabFolderExport As Global.System.Windows.Controls.TabItem

    Friend WithEvents LblFEStartFolder As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtFEStartFolder As Global.System.Windows.Controls.TextBox

    Friend WithEvents CmdFEStartFolder As Global.System.Windows.Controls.Button

    Friend WithEvents CmdFEStartSearch As Global.System.Windows.Controls.Button

    Friend WithEvents LblFEStartSearch As Global.System.Windows.Controls.TextBlock

    Friend WithEvents GrbFESelect As Global.System.Windows.Controls.TextBlock

    ''' <summary>
    ''' LstFE is a ListView with one declared column, GvcFEName, while LstFESelect below is a
    ''' ListBox, so the two lists expose items and columns differently.
    ''' </summary>
    Friend WithEvents LstFE As Global.System.Windows.Controls.ListView

    Friend WithEvents GvcFEName As Global.System.Windows.Controls.GridViewColumn

    ''' <summary>
    ''' The four selection buttons (SelectAll, SelectOn, SelectAllOff, SelectOnOff) follow the same
    ''' naming in the FE, unprefixed and Para groups.
    ''' </summary>
    Friend WithEvents CmdFESelectAll As Global.System.Windows.Controls.Button

    Friend WithEvents CmdFESelectOn As Global.System.Windows.Controls.Button

    Friend WithEvents CmdFESelectAllOff As Global.System.Windows.Controls.Button

    Friend WithEvents CmdFESelectOnOff As Global.System.Windows.Controls.Button

    Friend WithEvents LstFESelect As Global.System.Windows.Controls.ListBox

    Friend WithEvents CmdFEToExcel As Global.System.Windows.Controls.Button

    Friend WithEvents LblFEToExcel As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblFEToExcelError As Global.System.Windows.Controls.TextBlock

    ''' <summary>
    ''' TabFolderInport's fields use the prefix EF rather than FE, and the tab names spell Inport as
    ''' written.
    ''' </summary>
    Friend WithEvents TabFolderInport As Global.System.Windows.Controls.TabItem

    Friend WithEvents TxtEFExcelFolder As Global.System.Windows.Controls.TextBox

    Friend WithEvents CmdEFExcelFolder As Global.System.Windows.Controls.Button

    ''' <summary>
    ''' The check boxes come in sets of four, one without a number and then 1 to 3. The same
    ''' numbering is used for FolderName here and for FamName, TypName and ParameterName on
    ''' TabExcelInport.
    ''' </summary>
    Friend WithEvents chkImportExcelFolderName As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelFolderName1 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelFolderName2 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelFolderName3 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmdEFFromExcel As Global.System.Windows.Controls.Button

    ''' <summary>
    ''' Fields for TabExcelExport carry no prefix, so for example CmdStartFolder belongs to this
    ''' group and CmdFEStartFolder to the FE group.
    ''' </summary>
    Friend WithEvents TabExcelExport As Global.System.Windows.Controls.TabItem

    Friend WithEvents LblStartFolder As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtStartFolder As Global.System.Windows.Controls.TextBox

    Friend WithEvents CmdStartFolder As Global.System.Windows.Controls.Button

    Friend WithEvents CmdStartSearch As Global.System.Windows.Controls.Button

    Friend WithEvents LblStartSearch As Global.System.Windows.Controls.TextBlock

    Friend WithEvents GrbPRBSelect As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LstPRB As Global.System.Windows.Controls.ListView

    Friend WithEvents GvcPRBPath As Global.System.Windows.Controls.GridViewColumn

    Friend WithEvents GvcPRBName As Global.System.Windows.Controls.GridViewColumn

    Friend WithEvents CmdSelectAll As Global.System.Windows.Controls.Button

    Friend WithEvents CmdSelectOn As Global.System.Windows.Controls.Button

    Friend WithEvents CmdSelectAllOff As Global.System.Windows.Controls.Button

    Friend WithEvents CmdSelectOnOff As Global.System.Windows.Controls.Button

    ''' <summary>
    ''' LstSelect is a ListView, unlike LstFESelect and LstParaSelect, which are ListBoxes. Its
    ''' columns differ from the GvcPRBPath and GvcPRBName columns of LstPRB only by the trailing
    ''' underscore.
    ''' </summary>
    Friend WithEvents LstSelect As Global.System.Windows.Controls.ListView

    Friend WithEvents GvcPRBPath_ As Global.System.Windows.Controls.GridViewColumn

    Friend WithEvents GvcPRBName_ As Global.System.Windows.Controls.GridViewColumn

    Friend WithEvents GrbPRBParameter As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblParameterFolder As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtParameterFolder As Global.System.Windows.Controls.TextBox

    Friend WithEvents CmdParameterFolder As Global.System.Windows.Controls.Button

    ''' <summary>
    ''' LstParameter has three declared columns, for name, family and type, all with a trailing
    ''' underscore.
    ''' </summary>
    Friend WithEvents LstParameter As Global.System.Windows.Controls.ListView

    Friend WithEvents GvcParaName_ As Global.System.Windows.Controls.GridViewColumn

    Friend WithEvents GvcParaFamily_ As Global.System.Windows.Controls.GridViewColumn

    Friend WithEvents GvcParaType_ As Global.System.Windows.Controls.GridViewColumn

    Friend WithEvents chkParameterueberschreiben As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmdFamilyXMLToExcel As Global.System.Windows.Controls.Button

    Friend WithEvents LblFamilyXMLToExcel As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblFamilyXMLToExcelError As Global.System.Windows.Controls.TextBlock

    ''' <summary>
    ''' In the TabExcelInport group, a Del check box comes before the TypName set and another before
    ''' the ParameterName set, so each of those sets is five check boxes long, while the FamName set
    ''' has four.
    ''' </summary>
    Friend WithEvents TabExcelInport As Global.System.Windows.Controls.TabItem

    Friend WithEvents TxtExcelFolder As Global.System.Windows.Controls.TextBox

    Friend WithEvents CmdExcelFolder As Global.System.Windows.Controls.Button

    Friend WithEvents chkImportExcelFamName As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelFamName1 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelFamName2 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelFamName3 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelTypDel As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelTypName As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelTypName1 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelTypName2 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelTypName3 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelParameterDel As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelParameterName As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelParameterName1 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelParameterName2 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkImportExcelParameterName3 As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmdFamilyXMLFromExcel As Global.System.Windows.Controls.Button

    ''' <summary>
    ''' This import group declares only an error text block, with no status text block beside it as
    ''' the export groups have.
    ''' </summary>
    Friend WithEvents LblFamilyfromExcelError As Global.System.Windows.Controls.TextBlock

    ''' <summary>
    ''' The Para-prefixed group repeats the FE group's layout of folder, search, lists, four
    ''' selection buttons and export, but it declares no error text block.
    ''' </summary>
    Friend WithEvents TabParaExcelExport As Global.System.Windows.Controls.TabItem

    Friend WithEvents LblParaStartFolder As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtParaStartFolder As Global.System.Windows.Controls.TextBox

    Friend WithEvents CmdParaStartFolder As Global.System.Windows.Controls.Button

    Friend WithEvents CmdParaStartSearch As Global.System.Windows.Controls.Button

    Friend WithEvents LblParaStartSearch As Global.System.Windows.Controls.TextBlock

    Friend WithEvents GrbParaPRBSelect As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LstParaPRB As Global.System.Windows.Controls.ListView

    Friend WithEvents GvcParaPRBName As Global.System.Windows.Controls.GridViewColumn

    Friend WithEvents CmdParaSelectAll As Global.System.Windows.Controls.Button

    Friend WithEvents CmdParaSelectOn As Global.System.Windows.Controls.Button

    Friend WithEvents CmdParaSelectAllOff As Global.System.Windows.Controls.Button

    Friend WithEvents CmdParaSelectOnOff As Global.System.Windows.Controls.Button

    Friend WithEvents LstParaSelect As Global.System.Windows.Controls.ListBox

    Friend WithEvents CmdParaFamilyXMLToExcel As Global.System.Windows.Controls.Button

    Friend WithEvents LblParaFamilyXMLToExcel As Global.System.Windows.Controls.TextBlock

    ''' <summary>
    ''' CmdClose and LblClosse (spelled as it stands) are declared after every tab group.
    ''' </summary>
    Friend WithEvents CmdClose As Global.System.Windows.Controls.Button

    Friend WithEvents LblClosse As Global.System.Windows.Controls.TextBlock

    ''' <summary>
    ''' _contentLoaded is the one private, non-control field and, as a Boolean, starts False.
    ''' </summary>
    Private _contentLoaded As Boolean

End Class
