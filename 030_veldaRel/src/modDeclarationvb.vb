' Holds the program's shared state as public module fields (settings, registry, web and file
' paths) that any code in the project can reach without passing values around.
Imports Microsoft.Win32
Imports System.IO

Module modDeclarationvb
    Public filXMLWebPath As FileInfo
    Public strSprache As String
    Public strSerialNumber As String
    Public strStartArt As String
    Public strError As String
    Public strTinLocalPath As String

    Public strTinLokalINIPath As String
    Public strTinGlobalINIPath As String
    Public strAppEXEName As String
    Public strAppName As String

    Public strWebAddress As String
    Public strWebUpdateDataFile As String
    Public strWebCounter As String


    Public keyPelleZaplan As Microsoft.Win32.RegistryKey
    Public keyPelleZaplanLocation As String
    Public keyPelleZaplanRoamableRootFolder As String
    Public keyPelleZaplanLanguage As String


    Public strZielLokalPath As String
    ''' <summary>
    ''' The separator Char is implicitly turned into a one-character String. It must stay declared
    ''' above the settings path, because module fields are initialized in declaration order.
    ''' </summary>
    Public strTrennzeichen As String = Path.DirectorySeparatorChar
    ''' <summary>
    ''' Built once at module initialization. For example, a startup folder of C:\App gives
    ''' C:\App\veldaRelSettings.xml on Windows.
    ''' </summary>
    Public strXMLConfigSettingsPath As String = System.Windows.Forms.Application.StartupPath & strTrennzeichen & "veldaRelSettings.xml"
    ''' <summary>
    ''' Read once at initialization rather than on each use.
    ''' </summary>
    Public strUserName As String = Environment.UserName
    Private bolSprache As Boolean = False

    Private strDialoge1 As String
    Private strDialoge2 As String

    Private strDialoge3 As String

    Private strDialoge4 As String

End Module
