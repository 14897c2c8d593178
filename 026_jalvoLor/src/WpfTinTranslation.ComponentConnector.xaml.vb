' Binds the named elements of this window's markup to fields of the window. InitializeComponent
' loads the markup resource once, using _contentLoaded to return early on any later call. While
' LoadComponent builds the element tree, WPF calls Connect with a numeric id and the created
' object for each named element. Connect maps each id from 1 to 94 to exactly one field, casting
' the object to that field's control type. After loading finishes, the rest of the class can reach
' every control directly through these fields.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Dynamic
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Windows.Markup

Partial Public Class WpfTinTranslation
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

#Region "Designer"

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/jalvoLor;component/wpftintranslation.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    '''<summary>
    ''' Connect
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' Ids follow the order in which named elements appear in the markup, so inserting a named
        ' element in the middle shifts every later id and this chain must change with it. Each
        ' branch stores one field and returns at once, so a call sets at most one field. The
        ' comparisons run in ascending order, so id 94 is tested against every lower id first.
        If connectionId = 1 Then
            ' CType throws InvalidCastException if the markup element is not a TextBlock, which
            ' aborts LoadComponent and leaves later fields unset.
            Me.LblTitel = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 2 Then
            ' GrbTitel is cast to TextBlock, not to a container control, so the element type in
            ' the markup must stay a TextBlock for this cast to succeed.
            Me.GrbTitel = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 3 Then
            ' TabTranslation is the only TabControl here. The TabItem fields that follow at ids 4,
            ' 21, 29, 58 and 77 split the remaining ids into runs, one run after each tab item.
            Me.TabTranslation = CType(target, System.Windows.Controls.TabControl)
            Return
        End If
        If connectionId = 4 Then
            ' Ids 5 through 20 come after this tab item and before the next TabItem at id 21.
            Me.TabFolderExport = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If connectionId = 5 Then
            Me.LblFEStartFolder = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 6 Then
            Me.TxtFEStartFolder = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 7 Then
            Me.CmdFEStartFolder = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 8 Then
            Me.CmdFEStartSearch = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 9 Then
            Me.LblFEStartSearch = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 10 Then
            Me.GrbFESelect = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 11 Then
            ' LstFE is a ListView, while LstFESelect at id 17 is a ListBox. Code that fills or
            ' reads them must use the members of the matching control type.
            Me.LstFE = CType(target, System.Windows.Controls.ListView)
            Return
        End If
        If connectionId = 12 Then
            ' A GridViewColumn is not a visual element, yet it still receives an id and is stored
            ' like any control. That lets code reach the column, for example to change its width
            ' or header.
            Me.GvcFEName = CType(target, System.Windows.Controls.GridViewColumn)
            Return
        End If
        If connectionId = 13 Then
            ' Ids 13 to 16 are four separate buttons whose names differ only by the suffixes All,
            ' On, AllOff and OnOff. Each keeps its own field.
            Me.CmdFESelectAll = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 14 Then
            Me.CmdFESelectOn = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 15 Then
            Me.CmdFESelectAllOff = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 16 Then
            Me.CmdFESelectOnOff = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 17 Then
            Me.LstFESelect = CType(target, System.Windows.Controls.ListBox)
            Return
        End If
        If connectionId = 18 Then
            Me.CmdFEToExcel = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 19 Then
            Me.LblFEToExcel = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 20 Then
            Me.LblFEToExcelError = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 21 Then
            ' The folder import run spans ids 22 to 28. It has a text box, a browse button, four
            ' check boxes and one action button, but no named label before the text box.
            Me.TabFolderInport = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If connectionId = 22 Then
            Me.TxtEFExcelFolder = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 23 Then
            Me.CmdEFExcelFolder = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 24 Then
            ' Ids 24 to 27 are four CheckBox fields sharing one name stem with no suffix, then 1,
            ' 2 and 3. Renaming one requires the same x:Name change in the markup.
            Me.chkImportExcelFolderName = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 25 Then
            Me.chkImportExcelFolderName1 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 26 Then
            Me.chkImportExcelFolderName2 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 27 Then
            Me.chkImportExcelFolderName3 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 28 Then
            Me.CmdEFFromExcel = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 29 Then
            ' The run from id 30 to id 57 is the longest. It holds a start folder and search
            ' block, a ListView with two columns, selection buttons, a second ListView, and a
            ' parameter folder block.
            Me.TabExcelExport = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If connectionId = 30 Then
            Me.LblStartFolder = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 31 Then
            Me.TxtStartFolder = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 32 Then
            Me.CmdStartFolder = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 33 Then
            Me.CmdStartSearch = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 34 Then
            Me.LblStartSearch = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 35 Then
            Me.GrbPRBSelect = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 36 Then
            Me.LstPRB = CType(target, System.Windows.Controls.ListView)
            Return
        End If
        If connectionId = 37 Then
            ' GvcPRBPath and GvcPRBName at ids 37 and 38 belong with LstPRB at id 36 in markup
            ' order.
            Me.GvcPRBPath = CType(target, System.Windows.Controls.GridViewColumn)
            Return
        End If
        If connectionId = 38 Then
            Me.GvcPRBName = CType(target, System.Windows.Controls.GridViewColumn)
            Return
        End If
        If connectionId = 39 Then
            Me.CmdSelectAll = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 40 Then
            Me.CmdSelectOn = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 41 Then
            Me.CmdSelectAllOff = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 42 Then
            Me.CmdSelectOnOff = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 43 Then
            ' LstSelect is a ListView, unlike LstFESelect at id 17 and LstParaSelect at id 90,
            ' which are both ListBox. Only this selection list can carry its own GridViewColumns
            ' at ids 44 and 45.
            Me.LstSelect = CType(target, System.Windows.Controls.ListView)
            Return
        End If
        If connectionId = 44 Then
            ' The trailing underscore is the only difference from GvcPRBPath at id 37. The two are
            ' separate column objects, and each must keep its exact name to match the markup.
            Me.GvcPRBPath_ = CType(target, System.Windows.Controls.GridViewColumn)
            Return
        End If
        If connectionId = 45 Then
            Me.GvcPRBName_ = CType(target, System.Windows.Controls.GridViewColumn)
            Return
        End If
        If connectionId = 46 Then
            Me.GrbPRBParameter = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 47 Then
            Me.LblParameterFolder = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 48 Then
            Me.TxtParameterFolder = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 49 Then
            Me.CmdParameterFolder = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 50 Then
            ' LstParameter at id 50 is followed by three underscore-suffixed columns at ids 51 to
            ' 53, in that markup order.
            Me.LstParameter = CType(target, System.Windows.Controls.ListView)
            Return
        End If
        If connectionId = 51 Then
            Me.GvcParaName_ = CType(target, System.Windows.Controls.GridViewColumn)
            Return
        End If
        If connectionId = 52 Then
            Me.GvcParaFamily_ = CType(target, System.Windows.Controls.GridViewColumn)
            Return
        End If
        If connectionId = 53 Then
            Me.GvcParaType_ = CType(target, System.Windows.Controls.GridViewColumn)
            Return
        End If
        If connectionId = 54 Then
            ' chkParameterueberschreiben is the one check box in the Excel export run; all other
            ' check boxes sit in the two import runs.
            Me.chkParameterueberschreiben = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 55 Then
            Me.CmdFamilyXMLToExcel = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 56 Then
            Me.LblFamilyXMLToExcel = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 57 Then
            Me.LblFamilyXMLToExcelError = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 58 Then
            ' The Excel import run spans ids 59 to 76. It has one folder text box and button, then
            ' three groups of check boxes, then one action button and an error text block.
            Me.TabExcelInport = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If connectionId = 59 Then
            Me.TxtExcelFolder = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 60 Then
            Me.CmdExcelFolder = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 61 Then
            ' Ids 61 to 64 repeat the four-name pattern of ids 24 to 27, this time with the
            ' FamName stem.
            Me.chkImportExcelFamName = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 62 Then
            Me.chkImportExcelFamName1 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 63 Then
            Me.chkImportExcelFamName2 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 64 Then
            Me.chkImportExcelFamName3 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 65 Then
            ' The Del check box comes before its Name group here, at id 65 ahead of ids 66 to 69.
            ' The same order holds at id 70 ahead of ids 71 to 74.
            Me.chkImportExcelTypDel = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 66 Then
            Me.chkImportExcelTypName = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 67 Then
            Me.chkImportExcelTypName1 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 68 Then
            Me.chkImportExcelTypName2 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 69 Then
            Me.chkImportExcelTypName3 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 70 Then
            Me.chkImportExcelParameterDel = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 71 Then
            Me.chkImportExcelParameterName = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 72 Then
            Me.chkImportExcelParameterName1 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 73 Then
            Me.chkImportExcelParameterName2 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 74 Then
            Me.chkImportExcelParameterName3 = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 75 Then
            ' CmdFamilyXMLFromExcel is followed only by an error text block at id 76, with no
            ' status label like LblFamilyXMLToExcel at id 56.
            Me.CmdFamilyXMLFromExcel = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 76 Then
            Me.LblFamilyfromExcelError = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 77 Then
            ' Ids 78 to 92 repeat the layout of ids 5 to 20 with Para-prefixed names. The
            ' parameter run has no error text block, and its ListView has a single column at id
            ' 85.
            Me.TabParaExcelExport = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If connectionId = 78 Then
            Me.LblParaStartFolder = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 79 Then
            Me.TxtParaStartFolder = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 80 Then
            Me.CmdParaStartFolder = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 81 Then
            Me.CmdParaStartSearch = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 82 Then
            Me.LblParaStartSearch = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 83 Then
            Me.GrbParaPRBSelect = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 84 Then
            Me.LstParaPRB = CType(target, System.Windows.Controls.ListView)
            Return
        End If
        If connectionId = 85 Then
            Me.GvcParaPRBName = CType(target, System.Windows.Controls.GridViewColumn)
            Return
        End If
        If connectionId = 86 Then
            Me.CmdParaSelectAll = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 87 Then
            Me.CmdParaSelectOn = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 88 Then
            Me.CmdParaSelectAllOff = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 89 Then
            Me.CmdParaSelectOnOff = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 90 Then
            ' LstParaSelect is cast to ListBox, like LstFESelect at id 17.
            Me.LstParaSelect = CType(target, System.Windows.Controls.ListBox)
            Return
        End If
        If connectionId = 91 Then
            Me.CmdParaFamilyXMLToExcel = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 92 Then
            Me.LblParaFamilyXMLToExcel = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 93 Then
            ' Ids 93 and 94 follow the last tab run and are not inside any of the TabItem ranges
            ' above.
            Me.CmdClose = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If connectionId = 94 Then
            ' LblClosse keeps this exact spelling, since it must match the element name in the
            ' markup.
            Me.LblClosse = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        ' This is reached only when the id is outside 1 to 94, for example 95, and then no field
        ' is assigned. The flag is already True from InitializeComponent, which sets it before
        ' LoadComponent, so this line leaves it unchanged.
        Me._contentLoaded = True
    End Sub
#End Region

End Class
