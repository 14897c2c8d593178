' Holds the add-in's process-wide state in module fields. This state includes the Revit
' application, document and dockable-pane handles, folder and file paths, the flags and pick
' points of running insert commands, and lists filled from templates. Any code in the project
' reads and sets these fields directly, and a value lasts until it is overwritten, across
' commands. Fields with an initializer start at that value. Arrays, objects and strings without
' one start as Nothing. The window fields are kept in modFenster.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB.Events
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Electrical


''' <summary>
''' Module members are implicitly Shared, so there is one copy of each field for the whole loaded
''' assembly.
''' </summary>
Module modDeklaration

    'Neu Gefordert für Revit2022 und ErweiterungsFenster
    '---------------------------------------------------
    Public myclsTinCommands As clsTinCommands

    Public strAnzeigeFamilyTextAndImage As String 'nur textvariable für ImageView
    Public strAnzeigeFamilyTooltip As String 'nur textvariable für ImageView
    Public strFamilyName As String 'string für export Browser Maße
    Public strColorName As String 'string für export Browser Maße
    ''' <summary>
    ''' These three fields are Bytes despite the str prefix. Each holds one colour channel from 0 to
    ''' 255, and all three start at 0 until set.
    ''' </summary>
    Public strColor_R As Byte 'string für export Browser Maße
    Public strColor_G As Byte 'string für export Browser Maße
    Public strColor_B As Byte 'string für export Browser Maße
    Public strSprache As String
    ''' <summary>
    ''' Starts as Nothing. Code that reads it before it is assigned gets no level.
    ''' </summary>
    Public ObjLevelID As ElementId

    'Für Typ Listen
    '-----------------------
    Public arrayTyp() As Object
    ''' <summary>
    ''' Declared as a plain Object, not an array like its neighbours, so it can hold an array or any
    ''' other value.
    ''' </summary>
    Public arraySymName As Object
    Public arrayTypBauListAlle() As Object
    Public arrayTypBauListAr() As Object
    Public arrayTypBauListHz() As Object
    Public arrayTypBauListLu() As Object
    Public arrayTypBauListSa() As Object
    Public arrayTypBauListGa() As Object
    Public arrayTypBauListEl() As Object
    Public arrayTypBauListPrjFa() As Object

    ''' <summary>
    ''' These doubles start at 0, and the three string fields below them start as Nothing rather
    ''' than "".
    ''' </summary>
    Public dblELAnreihenXStart As Double
    Public dblELAnreihenYStart As Double
    Public dblELAnreihenAbstandX As Double
    Public dblELAnreihenAbstandY As Double
    Public dblELAnreihenAbstandXStart As Double
    Public dblELAnreihenAbstandYStart As Double
    Public strELAnreihenZeileY As String
    Public strELAnreihenSpalteX As String
    Public strELAnreihenVersatz As String
    ''' <summary>
    ''' Both objects stay Nothing until an arrange command sets them.
    ''' </summary>
    Public objElAnreihenFamilyInst As FamilyInstance
    Public oldElAnreihenPlace As XYZ
    Public dblELRelativX As Double
    Public dblELRelativY As Double

    'für Systemdefinition Aufruf im Browser
    '----------------------------------------
    Public strDocDefinitionPath As String

    'für xml open "*-Browser.xml"
    '----------------------------
    Public arrayTypSystemListAlle() As Object
    Public arrayTypSystemListHz() As Object
    Public arrayTypSystemListLu() As Object
    Public arrayTypSystemListSa() As Object
    Public arrayTypWallListAr() As Object

    ''' <summary>
    ''' These DirectoryInfo and FileInfo fields are Nothing until assigned, so reading a member of
    ''' one before that throws.
    ''' </summary>
    Public dirKombiSystemFrame As System.IO.DirectoryInfo
    Public dirKombi As System.IO.DirectoryInfo
    Public dirKombiConfig As System.IO.DirectoryInfo
    Public dirKombiBox As System.IO.DirectoryInfo

    Public strSGSystemPath As String
    Public strSGSystemAktuellPath As String
    Public dirSGSystemFrame As System.IO.DirectoryInfo
    Public dirSGSystemJunctionBox As System.IO.DirectoryInfo
    Public dirSGSystemConfig As System.IO.DirectoryInfo
    Public filSGSystemLastInsertXML As System.IO.FileInfo
    Public dirSGSystemLastInsert As System.IO.DirectoryInfo

    'für RFADaten /\
    '--------------------------------------------------
    ''' <summary>
    ''' These three paths have no initial value and are Nothing until assigned, unlike the ""
    ''' defaults below.
    ''' </summary>
    Public strBrowserLocalPath As String
    Public strBrowserLokalINIPath As String
    Public strBrowserGlobalINIPath As String

    Public strProjectBoxName As String = "RaldeRio"
    Public strBrowserFamilyPath As String = ""
    Public strBrowserFamilyLeisteAlle As String = ""
    Public strBrowserFamilyLeisteAr As String = ""
    Public strBrowserFamilyLeisteHeizung As String = ""
    Public strBrowserFamilyLeisteLuft As String = ""
    Public strBrowserFamilyLeisteWasser As String = ""
    Public strBrowserFamilyLeisteElektro As String = ""
    Public strBrowserFamilyLeisteGas As String = ""
    ''' <summary>
    ''' The size is kept as a string, and both fields start at "42". Changing strButtonSize leaves
    ''' strButtonSizeDefault as it is.
    ''' </summary>
    Public strButtonSize As String = "42"
    Public strButtonSizeDefault As String = "42"
    Public strURLStatus As String = ""
    Public strURLStatusFamily As String = ""

    Public strProgrammName As String = "ProjectBox Browser"
    Public strProjectBoxSeriennummer As String = ""


    ''' <summary>
    ''' The Char converts implicitly to a one-character string: a backslash on Windows and "/" on
    ''' Unix-like systems.
    ''' </summary>
    Public strTrennzeichen As String = System.IO.Path.DirectorySeparatorChar
    '\
    Public bolDocDefinition As Boolean = False

    ''' <summary>
    ''' These fields hold whatever Revit objects were last assigned to them. If the active document
    ''' changes, they keep the old one until they are set again.
    ''' </summary>
    Public rdo_dpid As DockablePaneId = Nothing
    Public rdo_dp As DockablePane = Nothing
    Public rap_UiCotrolledApplication As UIControlledApplication = Nothing
    Public rap_Document As Document = Nothing
    Public rap_UiDocument As UIDocument = Nothing

    Public bolSoftwareSchutzOff As Boolean = False
    ''' <summary>
    ''' Starts True and stays True until some code sets it to False.
    ''' </summary>
    Public bolErsterStart As Boolean = True

    Public strCfgPath As String = ""
    Public intRequest As Integer = 0

    Public strRFAName As String = ""
    Public strDragCommands As String = ""
    Public strFamilyArt As String = ""
    ''' <summary>
    ''' Created when the module loads, so Add works at once. IDs pile up until the list is cleared.
    ''' </summary>
    Public _added_element_ids As List(Of ElementId) = New List(Of ElementId)
    Public strFamiliyTyp As String = ""
    Public strFamiliyLevelName As String = ""
    Public bolFamilyInserting As Boolean = False
    Public bolEscape As Boolean = False
    Public bolPaceOnWorkPlane As Boolean = False
    Public bolPaceOnVerticalFace As Boolean = False
    Public bolPlaceOnFace As Boolean = False
    Public intPaceOnWorkPlaneShow As Integer = 0
    ''' <summary>
    ''' Unlike the other lists here, this one starts as Nothing and must be created before Add is
    ''' called.
    ''' </summary>
    Public lstParametersNotFound As List(Of clsTinCommands_.SetParameters) = Nothing

    Public bolWireInserting As Boolean = False
    Public bolKeyReturn As Boolean = False
    ''' <summary>
    ''' All pick points start as Nothing, so each must be checked or set before its X, Y or Z is
    ''' read.
    ''' </summary>
    Public pickPoint1 As XYZ = Nothing
    Public pickPoint2 As XYZ = Nothing
    Public pickPoint3 As XYZ = Nothing
    Public pickPoint4 As XYZ = Nothing
    Public pickPoint As XYZ = Nothing
    Public p12Temp As XYZ = Nothing
    Public p14Temp As XYZ = Nothing
    Public p23Temp As XYZ = Nothing
    Public p43Temp As XYZ = Nothing

    Public bolElAnreihenSprinkler As Boolean = False
    Public bolElAnreihenSprinklerSymbolAbstand As Boolean = False
    Public bolElAnreihenCancel As Boolean = False
    Public bolElAnreihenEinfuegen As Boolean = False
    Public bolElAnreihenPunktSelect As Boolean = False

    Public bolElektrocmdLevel As Boolean = False
    Public bolElektroSymbolVersatz As Boolean = False

    ''' <summary>
    ''' Created empty when the module loads. It keeps growing until some code clears it.
    ''' </summary>
    Public LogList As New List(Of String)
    ''' <summary>
    ''' Both factors start at 1.0, not 0, so a product with them leaves a value unchanged until they
    ''' are set.
    ''' </summary>
    Public dblDisplayScallX As Double = 1.0
    Public dblDisplayScallY As Double = 1.0

    'für Templateauswahl Revit2021
    '----------------------------------------------------
    Public bolDocTempLoad As Boolean = True
    Public listTemplate As List(Of String) = New List(Of String)
    Public listProject As List(Of String) = New List(Of String)

    'für DocDefinition
    '--------------------------------
    Public DocDefinition As Document = Nothing
    Public listTemplateSystemPlumbing As List(Of String) = New List(Of String)
    Public listTemplateSystemMechanical As List(Of String) = New List(Of String)
    Public listTemplateFirmaSystemPlumbing As List(Of String) = New List(Of String)
    Public listTemplateFirmaSystemMechanical As List(Of String) = New List(Of String)
    Public listTemplateWall As List(Of String) = New List(Of String)

    'für FirmaTemplate
    '--------------------------------
    Public DocFirmaTemplate As Document = Nothing
    Public bolFirmaTemplateOnly As Boolean = False
    Public strFirmaTemplatePath As String = ""

    'übersetzungsbereich
    '--------------------------------
    Public m_rooms As List(Of Room) = New List(Of Room) '19.08.18
    Public m_meprooms As List(Of Space) = New List(Of Space) '19.08.18

    ''' <summary>
    ''' The grid counters start at 0, and the path starts as "".
    ''' </summary>
    Public intKombiColumn As Integer = 0
    Public intKombiRow As Integer = 0
    Public strKombiBoxPath As String = ""

    'für  System Grid
    Public intSGSystemNameDefault As Integer = 0
    Public strSGSystemFrame As String = ""
    Public strSGSystemJunctionBox As String = ""
    Public bolSGSystemInserting As Boolean = False
    ''' <summary>
    ''' The only non-empty string default in the grid block.
    ''' </summary>
    Public strSGInsertDirection As String = "R"
    Public intSGColumn As Integer = 0
    Public intSGRow As Integer = 0
    Public intSGTotColumn As Integer = 0
    Public intSGTotRow As Integer = 0

    'für Translation RFA samt Pfade und Verzeichnisse
    Public intTranslationArt As Integer = 0
    Public strRFANameTrans As String = ""
    Public strVerzeichnisNameOriginalTrans As String = ""
    Public bolParameterueberschreiben As Boolean = False

    Public bolFileShortcuts As Boolean = False

End Module

''' <summary>
''' The window fields of modDeklaration, kept apart: a field of a WPF type stops the module that
''' holds it from loading where WPF is missing (Mono).
''' </summary>
Module modFenster
    ''' <summary>
    ''' Each window field is Nothing until its window is created and assigned. Reading a member of
    ''' one before that throws.
    ''' </summary>
    Public mywpfJalvoLor As wpfJalvoLor
    Public mywpfTinOption As wpfTinOption
    Public mywpfTinTyp As TypeSelectionWindow
    Public mywpfTinELAnreihen As ArrangeElementsWindow
    Public mywpfTinELRelativ As wpfTinELRelativ
    Public mywpfTinELSwitchGroup As SystemSettingsWindow
    Public mywpfTinTranslation As WpfTinTranslation
End Module
