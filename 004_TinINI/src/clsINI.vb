' Wraps a set of Windows INI settings behind named properties, each indexed by a file path and
' bound to one fixed section and key. Every property Get calls funIniWertLesen, which trims its
' inputs and reads the entry through GetPrivateProfileStringA into a 200-character buffer. Every
' Set calls subIniWertSchreiben, which trims its inputs and writes through
' WritePrivateProfileStringW. Nothing is loaded up front: each access reads or writes the file
' named by the INIPath index, so one instance can serve different files and no call order is
' required. Each private sm field receives the value that its property's Get last read, and a Set
' does not update it.
Option Strict Off
Option Explicit On

''' <summary>
''' Between calls, the class holds nothing but the sm fields; the INI file named on each call is the
''' only real store. A value written through any instance is therefore what the next Get on that
''' path returns. Browser_ProgrammPath_Projekte is the Default property, so indexing an instance
''' directly, as obj(path), reads or writes [ProgrammPath] Projekte.
''' </summary>
Public Class clsINI

    '##########################################################
    Private smBrowser_ProgrammPath_Projekte As String
    ''' <summary>
    ''' Each field in this group is assigned by the Get of the matching property from the
    ''' [ProgrammPath] section. It is only as fresh as that property's last Get, because a Set
    ''' leaves the field unchanged.
    ''' </summary>
    Private smBrowser_ProgrammPath_Vorlagen As String
    Private smBrowser_ProgrammPath_Family As String
    Private smBrowser_ProgrammPath_Family_Firma As String
    Private smBrowser_ProgrammPath_FamilyLeiste As String
    Private smBrowser_ProgrammPath_Template_Firma As String
    Private smBrowser_ProgrammPath_FamilyLeisteAlle As String
    Private smBrowser_ProgrammPath_FamilyLeisteAr As String
    Private smBrowser_ProgrammPath_FamilyLeisteHeizung As String
    Private smBrowser_ProgrammPath_FamilyLeisteLuft As String
    Private smBrowser_ProgrammPath_FamilyLeisteWasser As String
    Private smBrowser_ProgrammPath_FamilyLeisteElektro As String
    Private smBrowser_ProgrammPath_FamilyLeisteGas As String
    Private smBrowser_ProgrammPath_Plankopf As String
    Private smBrowser_ProgrammPath_Blattkopf As String
    Private smBrowser_ProgrammPath_Kanal As String
    Private smBrowser_ProgrammPath_ArtikelDB As String
    Private smBrowser_ProgrammPath_ecscadcfg As String
    Private smBrowser_ProgrammPath_WBlock As String
    Private smBrowser_ProgrammPath_Plotstiltabelle As String
    Private smBrowser_ProgrammPath_MaterialDB As String
    '##########################################################
    Private smBrowser_Vorgaben_FamilyTextAndImage As String
    ''' <summary>
    ''' This field is filled from the key FamilyTooltip, not from a key named after the field. The
    ''' other [Vorgaben] fields mirror their key names, except smBrowser_Vorgaben_BrowserPlanImage,
    ''' which reads the key Image.
    ''' </summary>
    Private smBrowser_Vorgaben_strAnzeigeFamilyTooltip As String
    Private smBrowser_Vorgaben_ButtonSize As String
    Private smBrowser_Vorgaben_Template_Firma As String

    ''' <summary>
    ''' Like all sm fields, these start as Nothing until their property's Get runs. After that they
    ''' hold a string, which may be empty.
    ''' </summary>
    Private smBrowser_Vorgaben_AnzahlBrowserPlan As String
    Private smBrowser_Vorgaben_BrowserPlanButtonHeight As String
    Private smBrowser_Vorgaben_BrowserPlanButtonWidth As String
    Private smBrowser_Vorgaben_BrowserPlanImage As String
    Private smBrowser_Vorgaben_BrowserPlanShort As String
    Private smBrowser_Vorgaben_AktivMakro As String
    Private smBrowser_Vorgaben_AktivMakroVerz As String
    Private smBrowser_Vorgaben_AktivEcscadMakro As String
    '##########################################################
    Private smBrowser_Plankopf_Layer As String
    ''' <summary>
    ''' Filled from [Plankopf] Farbe. This pair and the [Grundrisse] pair below use the identical
    ''' key names Layer and Farbe, so only the section string separates them in the file.
    ''' </summary>
    Private smBrowser_Plankopf_Farbe As String

    '##########################################################
    Private smBrowser_Grundrisse_Layer As String
    Private smBrowser_Grundrisse_Farbe As String
    '##########################################################
    Private smBrowser_Programm_AutocadStarten As String
    ''' <summary>
    ''' Cache for the [Programm] section. smBrowser_Programm_ArtikelDB is filled from [Programm]
    ''' ArtikelDB, which is a separate entry from the [ProgrammPath] ArtikelDB behind
    ''' smBrowser_ProgrammPath_ArtikelDB.
    ''' </summary>
    Private smBrowser_Programm_BrowserPlan As String
    Private smBrowser_Programm_Sprache As String
    Private smBrowser_Programm_AutocadVersion As String
    Private smBrowser_Programm_AutocadVersionGenau As String
    Private smBrowser_Programm_Version2007 As String
    Private smBrowser_Programm_Version2006 As String
    Private smBrowser_Programm_ArtikelDB As String
    Private smBrowser_Programm_RelativPause As String
    Private smBrowser_Programm_ZentriertPause As String
    Private smBrowser_Programm_AnreihenPause As String
    Private smBrowser_Programm_FarbWechselPause As String
    Private smBrowser_Programm_PlankopfPause As String
    Private smBrowser_Programm_AttributPause As String
    Private smBrowser_Programm_BrowserPlanLeft As String
    Private smBrowser_Programm_BrowserPlanTop As String
    Private smBrowser_Programm_RelativX As String
    Private smBrowser_Programm_RelativY As String
    Private smBrowser_Programm_SymbolX As String
    Private smBrowser_Programm_SymbolY As String
    Private smBrowser_Programm_Verweis As String
    Private smBrowser_Programm_ShortEinAus As String

    '##########################################################
    Private smBrowser_Projekt_Massstab As String
    ''' <summary>
    ''' Cache for the [Projekt] section. smBrowser_Projekt_SymboleinfügeArt and
    ''' smBrowser_Projekt_Textgrösse come from keys whose names contain ü and ö, so those key
    ''' strings must match the file character for character.
    ''' </summary>
    Private smBrowser_Projekt_Aktuellscall As String
    Private smBrowser_Projekt_Globalscall As String
    Private smBrowser_Projekt_Printscall As String
    Private smBrowser_Projekt_Symbolscall As String
    Private smBrowser_Projekt_LeitungStyle As String
    Private smBrowser_Projekt_APUP As String
    Private smBrowser_Projekt_SymboleinfügeArt As String
    Private smBrowser_Projekt_Font As String
    Private smBrowser_Projekt_Textgrösse As String
    Private smBrowser_Projekt_Textvongruppe As String
    Private smBrowser_Projekt_ApparateFilter1 As String
    Private smBrowser_Projekt_ApparateFilter2 As String
    Private smBrowser_Projekt_ApparateFilter3 As String
    Private smBrowser_Projekt_ApparateFilter4 As String
    Private smBrowser_Projekt_AktivProjekt As String
    Private smBrowser_Projekt_FromTemplate As String
    '##########################################################
    Private smBrowser_Lizenzierung_Projektverwaltung As String
    ''' <summary>
    ''' Cache for the [Lizenzierung] section. These values are read as plain text like every other
    ''' key, and this class does not check their content.
    ''' </summary>
    Private smBrowser_Lizenzierung_BrowserPlan As String
    Private smBrowser_Lizenzierung_Auswertung As String

    '##########################################################
    Private smBrowser_DruckerEinstellungen_DruckerName As String
    ''' <summary>
    ''' Cache for [DruckerEinstellungen]. Plotmassstab_mm, Plotmassstab_Einheit, Plotabstand_X and
    ''' Plotabstand_Y read their own keys, separate from Plotmassstab and Plotabstand, so each of
    ''' the six must be written on its own.
    ''' </summary>
    Private smBrowser_DruckerEinstellungen_DruckerFormat As String
    Private smBrowser_DruckerEinstellungen_DruckerAusrichtung As String
    Private smBrowser_DruckerEinstellungen_Plotstift As String
    Private smBrowser_DruckerEinstellungen_Plotbereich As String
    Private smBrowser_DruckerEinstellungen_GroesseAngepasst As String
    Private smBrowser_DruckerEinstellungen_Plotmassstab As String
    Private smBrowser_DruckerEinstellungen_Plotmassstab_mm As String
    Private smBrowser_DruckerEinstellungen_Plotmassstab_Einheit As String
    Private smBrowser_DruckerEinstellungen_Plotabstand As String
    Private smBrowser_DruckerEinstellungen_Plotabstand_X As String
    Private smBrowser_DruckerEinstellungen_Plotabstand_Y As String
    Private smBrowser_DruckerEinstellungen_FensterX1 As String
    Private smBrowser_DruckerEinstellungen_FensterY1 As String
    Private smBrowser_DruckerEinstellungen_FensterX2 As String
    Private smBrowser_DruckerEinstellungen_FensterY2 As String

    '##########################################################
    Private smBrowser_PlotterEinstellungen_PlotterName As String
    ''' <summary>
    ''' Cache for [PlotterEinstellungen]. Plotstift and Plotmassstab exist both here and in
    ''' [DruckerEinstellungen] as distinct entries that share key names.
    ''' </summary>
    Private smBrowser_PlotterEinstellungen_PlotterFormat As String
    Private smBrowser_PlotterEinstellungen_PlotterAusrichtung As String
    Private smBrowser_PlotterEinstellungen_Plotstift As String
    Private smBrowser_PlotterEinstellungen_Plotmassstab As String
    Private smBrowser_PlotterEinstellungen_LayoutName As String
    Private smBrowser_PlotterEinstellungen_LayerName As String
    Private smBrowser_PlotterEinstellungen_LayerFarbe As String

    '##########################################################
    Private smGruppe_Layer_Name As String
    ''' <summary>
    ''' Filled from [Layer] Farbe. smGruppe_Symbolverhalten_FreiLayerNameOK is also filled from the
    ''' [Layer] section, despite the group in its name.
    ''' </summary>
    Private smGruppe_Layer_Farbe As String

    '##########################################################
    Private smGruppe_SymEinfuegen_0_0 As String
    ''' <summary>
    ''' Cache for [SymEinfuegen]. smGruppe_SymEinfuegen_0_0 is read from the literal key 0_0.
    ''' </summary>
    Private smGruppe_SymEinfuegen_Fix As String
    Private smGruppe_SymEinfuegen_SymbolscallAktiv As String
    Private smGruppe_SymEinfuegen_Skalierung As String
    Private smGruppe_SymEinfuegen_Rotation As String

    '##########################################################
    Private smGruppe_Symbolverhalten_Osmode As String
    ''' <summary>
    ''' Cache for [Symbolverhalten]. These keys are spelled fang and ortho in lowercase, while
    ''' [Leitungen] uses Fang and Ortho. The profile API matches names without regard to case, so
    ''' the casing does not change which entry within a section is found.
    ''' </summary>
    Private smGruppe_Symbolverhalten_fang As String
    Private smGruppe_Symbolverhalten_ortho As String
    Private smGruppe_Symbolverhalten_FreiLayerNameOK As String

    '##########################################################
    Private smGruppe_Leitungen_LayerNameBoden As String
    ''' <summary>
    ''' Layer-name keys for [Leitungen], one for each of the suffixes Boden, Decke, Wand, Hohldecke,
    ''' Hohlboden and Erdung. The LinienTyp fields below use the same six suffixes.
    ''' </summary>
    Private smGruppe_Leitungen_LayerNameDecke As String
    Private smGruppe_Leitungen_LayerNameWand As String
    Private smGruppe_Leitungen_LayerNameHohldecke As String
    Private smGruppe_Leitungen_LayerNameHohlboden As String
    Private smGruppe_Leitungen_LayerNameErdung As String

    Private smGruppe_Leitungen_LinienTypBoden As String
    Private smGruppe_Leitungen_LinienTypDecke As String
    Private smGruppe_Leitungen_LinienTypWand As String
    Private smGruppe_Leitungen_LinienTypHohldecke As String
    Private smGruppe_Leitungen_LinienTypHohlboden As String
    Private smGruppe_Leitungen_LinienTypErdung As String

    ''' <summary>
    ''' These [Leitungen] keys have no per-suffix variant: one LayerFarbe, Osmode, Fang and Ortho
    ''' each apply to the whole section.
    ''' </summary>
    Private smGruppe_Leitungen_LayerFarbe As String
    Private smGruppe_Leitungen_Osmode As String
    Private smGruppe_Leitungen_Fang As String
    Private smGruppe_Leitungen_Ortho As String

    '##########################################################
    Private smGruppe_DateinLink As String
    ''' <summary>
    ''' Filled from [Leitungen] Ortho, the same section and key as smGruppe_Leitungen_Ortho. Both
    ''' fields therefore hold the same value whenever both properties have read the same unchanged
    ''' file.
    ''' </summary>
    Private smKanal_Leitungen_Ortho As String

    '==========================================================================================================================================

    Private Declare Function GetPrivateProfileStringNull Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As Long, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Long, ByVal lpFileName As String) As Long
    '==========================================================================================================================================

    #Region "API Deklarationen"

    Private Declare Function GetPrivateProfileString Lib "KERNEL32" Alias "GetPrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function WritePrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileStringW" (ByVal sApplication As String, ByVal sKey As String, ByVal sValue As String, ByVal sIniName As String) As Integer
    #End Region

    ''' <summary>
    ''' Returns the text of one INI entry. The result is "" when the file, section or key is
    ''' missing, when the entry is empty, or when any exception occurs, so a caller cannot tell
    ''' these cases apart from the result alone. Path, section and key are trimmed before use, so "
    ''' Projekte " and "Projekte" address the same key.
    ''' </summary>
    Public Function funIniWertLesen(ByVal IniPathName As String, ByVal IniSection As String, ByVal IniKey As String) As String

        Try

            ' A path with no folder part is resolved by the profile API against the Windows
            ' directory, not the current directory, so a full path is needed to reach a file
            ' elsewhere. Trim turns Nothing into "", so a Nothing section or key reaches the API
            ' as an empty string rather than a null pointer, and the API's mode for listing all
            ' names is never used.
            Dim IniPNa As String = Trim(IniPathName)
            Dim IniSect As String = Trim(IniSection)
            Dim IniK As String = Trim(IniKey)

            Dim retVal As Integer
            ' The API writes into this buffer of 200 spaces. With nSize 200 it copies at most 199
            ' characters plus a terminating null, so a 250-character value comes back as its first
            ' 199 characters with retVal 199.
            Dim strTemp As String = Space(200)

            ' lpDefault is "", so a missing entry gives retVal 0. The declaration has no Unicode
            ' or Auto modifier, so the strings are marshaled as ANSI to GetPrivateProfileStringA
            ' using the system code page.
            retVal = GetPrivateProfileString(IniSect, IniK, "", strTemp, 200, IniPNa)
            ' retVal counts the characters copied, not counting the null, so Left drops the null
            ' and the leftover padding. For the value C:\Projekte, retVal is 11 and the 189
            ' trailing spaces are discarded.
            strTemp = Left(strTemp, retVal)
            ' An empty read gives "", exactly as a missing key does. Any other text is returned
            ' unchanged, including spaces inside the value.
            If strTemp = "" Then
                funIniWertLesen = ""
            Else
                funIniWertLesen = strTemp
            End If

            funIniWertLesen = funIniWertLesen

        Catch

            ' Any exception raised during the read ends in "", so the property getters that call
            ' this function never receive an exception from it.
            funIniWertLesen = ""

        End Try

    End Function

    ''' <summary>
    ''' Writes one INI entry, and the profile API creates the key, the section, or the file itself
    ''' when they are absent. The API's result is not passed back, so a failed write, such as to a
    ''' read-only file or a missing folder, goes unnoticed by the caller, as does any exception,
    ''' which the empty Catch discards.
    ''' </summary>
    Public Sub subIniWertSchreiben(ByVal IniPathName As String, ByVal IniSection As String, ByVal IniKey As String, ByVal IniWert As String)

        Try

            ' Section and key are trimmed the same way as in funIniWertLesen, so an entry written
            ' here is found again by a read that passes the same untrimmed strings.
            Dim IniPNa As String = Trim(IniPathName)
            Dim IniSect As String = Trim(IniSection)
            Dim IniK As String = Trim(IniKey)
            ' The value is trimmed too, so "  A4  " is stored as A4, and leading or trailing
            ' spaces can never be saved. Trim also turns Nothing into "", so a Nothing value
            ' writes an empty entry rather than deleting the key, which the API would do for a
            ' null string.
            Dim IniW As String = Trim(IniWert)
            Dim intReturn As Long

            ' The declaration is Unicode, so the strings reach WritePrivateProfileStringW as
            ' UTF-16, while reads go through the ANSI entry point. The API returns nonzero on
            ' success and zero on failure, but that result is only stored in intReturn.
            intReturn = WritePrivateProfileString(IniSect, IniK, IniW, IniPNa)

        Catch

        End Try

    End Sub

    '#####################################################################################################################################################################

    Default Property Browser_ProgrammPath_Projekte(ByVal INIPath As String) As String
        Get
            ' Reads [ProgrammPath] Projekte from the file at INIPath on every Get, so each Get in
            ' a loop costs a separate file read.
            smBrowser_ProgrammPath_Projekte = funIniWertLesen(INIPath, "ProgrammPath", "Projekte")
            Browser_ProgrammPath_Projekte = smBrowser_ProgrammPath_Projekte
        End Get
        Set(ByVal Value As String)
            ' The write happens at once. The next Get on the same path returns the trimmed value,
            ' but smBrowser_ProgrammPath_Projekte keeps its old content until that Get runs.
            subIniWertSchreiben(INIPath, "ProgrammPath", "Projekte", Value)
        End Set
    End Property

    ''' <summary>
    ''' Reads [ProgrammPath] Template_Firma. Browser_Vorgaben_Template_Firma reads a key of the same
    ''' name from [Vorgaben], and the two are separate entries that can differ.
    ''' </summary>
    Property Browser_ProgrammPath_Template_Firma(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_Template_Firma = funIniWertLesen(INIPath, "ProgrammPath", "Template_Firma")
            Browser_ProgrammPath_Template_Firma = smBrowser_ProgrammPath_Template_Firma
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "Template_Firma", Value)
        End Set
    End Property

    ''' <summary>
    ''' Key Family_Firma in [ProgrammPath], which is distinct from the Family key read by
    ''' Browser_ProgrammPath_Family.
    ''' </summary>
    Property Browser_ProgrammPath_Family_Firma(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_Family_Firma = funIniWertLesen(INIPath, "ProgrammPath", "Family_Firma")
            Browser_ProgrammPath_Family_Firma = smBrowser_ProgrammPath_Family_Firma
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "Family_Firma", Value)
        End Set
    End Property

    ''' <summary>
    ''' [ProgrammPath] Vorlagen. A path longer than 199 characters is written in full but reads back
    ''' cut to 199 characters by the 200-character buffer in funIniWertLesen.
    ''' </summary>
    Property Browser_ProgrammPath_Vorlagen(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_Vorlagen = funIniWertLesen(INIPath, "ProgrammPath", "Vorlagen")
            Browser_ProgrammPath_Vorlagen = smBrowser_ProgrammPath_Vorlagen
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "Vorlagen", Value)
        End Set
    End Property

    Property Browser_ProgrammPath_Family(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_Family = funIniWertLesen(INIPath, "ProgrammPath", "Family")
            Browser_ProgrammPath_Family = smBrowser_ProgrammPath_Family
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "Family", Value)
        End Set
    End Property

    ''' <summary>
    ''' The properties from FamilyLeisteAlle down to FamilyLeisteGas each bind to a [ProgrammPath]
    ''' key equal to their suffix, FamilyLeisteAlle for this one. FamilyLeiste itself is a separate
    ''' key further down.
    ''' </summary>
    Property Browser_ProgrammPath_FamilyLeisteAlle(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_FamilyLeisteAlle = funIniWertLesen(INIPath, "ProgrammPath", "FamilyLeisteAlle")
            Browser_ProgrammPath_FamilyLeisteAlle = smBrowser_ProgrammPath_FamilyLeisteAlle
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "FamilyLeisteAlle", Value)
        End Set
    End Property

    Property Browser_ProgrammPath_FamilyLeisteAr(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_FamilyLeisteAr = funIniWertLesen(INIPath, "ProgrammPath", "FamilyLeisteAr")
            Browser_ProgrammPath_FamilyLeisteAr = smBrowser_ProgrammPath_FamilyLeisteAr
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "FamilyLeisteAr", Value)
        End Set
    End Property

    ''' <summary>
    ''' Like its neighbours, this getter returns "" rather than raising an error when the key is
    ''' absent, so a caller that builds a path from it gets an empty string to check.
    ''' </summary>
    Property Browser_ProgrammPath_FamilyLeisteHeizung(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_FamilyLeisteHeizung = funIniWertLesen(INIPath, "ProgrammPath", "FamilyLeisteHeizung")
            Browser_ProgrammPath_FamilyLeisteHeizung = smBrowser_ProgrammPath_FamilyLeisteHeizung
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "FamilyLeisteHeizung", Value)
        End Set
    End Property

    Property Browser_ProgrammPath_FamilyLeisteLuft(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_FamilyLeisteLuft = funIniWertLesen(INIPath, "ProgrammPath", "FamilyLeisteLuft")
            Browser_ProgrammPath_FamilyLeisteLuft = smBrowser_ProgrammPath_FamilyLeisteLuft
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "FamilyLeisteLuft", Value)
        End Set
    End Property

    Property Browser_ProgrammPath_FamilyLeisteWasser(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_FamilyLeisteWasser = funIniWertLesen(INIPath, "ProgrammPath", "FamilyLeisteWasser")
            Browser_ProgrammPath_FamilyLeisteWasser = smBrowser_ProgrammPath_FamilyLeisteWasser
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "FamilyLeisteWasser", Value)
        End Set
    End Property

    Property Browser_ProgrammPath_FamilyLeisteElektro(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_FamilyLeisteElektro = funIniWertLesen(INIPath, "ProgrammPath", "FamilyLeisteElektro")
            Browser_ProgrammPath_FamilyLeisteElektro = smBrowser_ProgrammPath_FamilyLeisteElektro
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "FamilyLeisteElektro", Value)
        End Set
    End Property

    Property Browser_ProgrammPath_FamilyLeisteGas(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_FamilyLeisteGas = funIniWertLesen(INIPath, "ProgrammPath", "FamilyLeisteGas")
            Browser_ProgrammPath_FamilyLeisteGas = smBrowser_ProgrammPath_FamilyLeisteGas
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "FamilyLeisteGas", Value)
        End Set
    End Property

    ''' <summary>
    ''' [ProgrammPath] FamilyLeiste is independent of the six suffixed FamilyLeiste keys above, and
    ''' setting it does not touch them.
    ''' </summary>
    Property Browser_ProgrammPath_FamilyLeiste(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_FamilyLeiste = funIniWertLesen(INIPath, "ProgrammPath", "FamilyLeiste")
            Browser_ProgrammPath_FamilyLeiste = smBrowser_ProgrammPath_FamilyLeiste
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "FamilyLeiste", Value)
        End Set
    End Property

    ''' <summary>
    ''' [ProgrammPath] Plankopf is a key, not the [Plankopf] section read by Browser_Plankopf_Layer
    ''' and Browser_Plankopf_Farbe.
    ''' </summary>
    Property Browser_ProgrammPath_Plankopf(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_Plankopf = funIniWertLesen(INIPath, "ProgrammPath", "Plankopf")
            Browser_ProgrammPath_Plankopf = smBrowser_ProgrammPath_Plankopf
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "Plankopf", Value)
        End Set
    End Property

    Property Browser_ProgrammPath_Blattkopf(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_Blattkopf = funIniWertLesen(INIPath, "ProgrammPath", "Blattkopf")
            Browser_ProgrammPath_Blattkopf = smBrowser_ProgrammPath_Blattkopf
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "Blattkopf", Value)
        End Set
    End Property

    ''' <summary>
    ''' [ProgrammPath] Kanal. It has no link in the file to Kanal_Leitungen_Ortho, which reads the
    ''' [Leitungen] section.
    ''' </summary>
    Property Browser_ProgrammPath_Kanal(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_Kanal = funIniWertLesen(INIPath, "ProgrammPath", "Kanal")
            Browser_ProgrammPath_Kanal = smBrowser_ProgrammPath_Kanal
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "Kanal", Value)
        End Set
    End Property

    ''' <summary>
    ''' [ProgrammPath] ArtikelDB. Browser_Programm_ArtikelDB reads ArtikelDB from [Programm]
    ''' instead, so the two can hold different values.
    ''' </summary>
    Property Browser_ProgrammPath_ArtikelDB(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_ArtikelDB = funIniWertLesen(INIPath, "ProgrammPath", "ArtikelDB")
            Browser_ProgrammPath_ArtikelDB = smBrowser_ProgrammPath_ArtikelDB
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "ArtikelDB", Value)
        End Set
    End Property

    Property Browser_ProgrammPath_MaterialDB(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_MaterialDB = funIniWertLesen(INIPath, "ProgrammPath", "MaterialDB")
            Browser_ProgrammPath_MaterialDB = smBrowser_ProgrammPath_MaterialDB
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "MaterialDB", Value)
        End Set
    End Property

    ''' <summary>
    ''' The key ecscadcfg is all lowercase here. Because the lookup ignores case, an entry written
    ''' as EcsCadCfg in [ProgrammPath] also matches.
    ''' </summary>
    Property Browser_ProgrammPath_ecscadcfg(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_ecscadcfg = funIniWertLesen(INIPath, "ProgrammPath", "ecscadcfg")
            Browser_ProgrammPath_ecscadcfg = smBrowser_ProgrammPath_ecscadcfg
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "ecscadcfg", Value)
        End Set
    End Property

    Property Browser_ProgrammPath_WBlock(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_WBlock = funIniWertLesen(INIPath, "ProgrammPath", "WBlock")
            Browser_ProgrammPath_WBlock = smBrowser_ProgrammPath_WBlock
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "WBlock", Value)
        End Set
    End Property

    ''' <summary>
    ''' [ProgrammPath] Plotstiltabelle. An empty result means the entry is absent or empty, and the
    ''' two cannot be told apart.
    ''' </summary>
    Property Browser_ProgrammPath_Plotstiltabelle(ByVal INIPath As String) As String
        Get
            smBrowser_ProgrammPath_Plotstiltabelle = funIniWertLesen(INIPath, "ProgrammPath", "Plotstiltabelle")
            Browser_ProgrammPath_Plotstiltabelle = smBrowser_ProgrammPath_Plotstiltabelle
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "ProgrammPath", "Plotstiltabelle", Value)
        End Set
    End Property

    '#####################################################################################################################################################################

    Property Browser_Vorgaben_FamilyTextAndImage(ByVal INIPath As String) As String
        Get
            ' Reads [Vorgaben] FamilyTextAndImage. Like every getter here it returns text, so a
            ' caller comparing it with a flag value must compare strings or convert explicitly.
            smBrowser_Vorgaben_FamilyTextAndImage = funIniWertLesen(INIPath, "Vorgaben", "FamilyTextAndImage")
            Browser_Vorgaben_FamilyTextAndImage = smBrowser_Vorgaben_FamilyTextAndImage
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "FamilyTextAndImage", Value)
        End Set
    End Property

    Property Browser_Vorgaben_strAnzeigeFamilyTooltip(ByVal INIPath As String) As String
        Get
            ' The key is FamilyTooltip, not strAnzeigeFamilyTooltip. Renaming the property leaves
            ' the file layout untouched, but changing this key string would leave existing entries
            ' unread.
            smBrowser_Vorgaben_strAnzeigeFamilyTooltip = funIniWertLesen(INIPath, "Vorgaben", "FamilyTooltip")
            Browser_Vorgaben_strAnzeigeFamilyTooltip = smBrowser_Vorgaben_strAnzeigeFamilyTooltip
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "FamilyTooltip", Value)
        End Set
    End Property

    Property Browser_Vorgaben_ButtonSize(ByVal INIPath As String) As String
        Get
            ' Returns [Vorgaben] ButtonSize as text. A caller converting it to a number gets an
            ' InvalidCastException when the key is missing, because the getter then returns "".
            smBrowser_Vorgaben_ButtonSize = funIniWertLesen(INIPath, "Vorgaben", "ButtonSize")
            Browser_Vorgaben_ButtonSize = smBrowser_Vorgaben_ButtonSize
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "ButtonSize", Value)
        End Set
    End Property

    Property Browser_Vorgaben_Template_Firma(ByVal INIPath As String) As String
        Get
            ' [Vorgaben] Template_Firma, separate from the [ProgrammPath] Template_Firma entry
            ' behind Browser_ProgrammPath_Template_Firma.
            smBrowser_Vorgaben_Template_Firma = funIniWertLesen(INIPath, "Vorgaben", "Template_Firma")
            Browser_Vorgaben_Template_Firma = smBrowser_Vorgaben_Template_Firma
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "Template_Firma", Value)
        End Set
    End Property

    Property Browser_Vorgaben_AnzahlBrowserPlan(ByVal INIPath As String) As String
        Get
            smBrowser_Vorgaben_AnzahlBrowserPlan = funIniWertLesen(INIPath, "Vorgaben", "AnzahlBrowserPlan")
            Browser_Vorgaben_AnzahlBrowserPlan = smBrowser_Vorgaben_AnzahlBrowserPlan
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "AnzahlBrowserPlan", Value)
        End Set
    End Property

    Property Browser_Vorgaben_BrowserPlanButtonHeight(ByVal INIPath As String) As String
        Get
            ' BrowserPlanButtonHeight and BrowserPlanButtonWidth are read independently. Nothing
            ' here keeps them consistent, and a file with only one of them set returns "" for the
            ' other.
            smBrowser_Vorgaben_BrowserPlanButtonHeight = funIniWertLesen(INIPath, "Vorgaben", "BrowserPlanButtonHeight")
            Browser_Vorgaben_BrowserPlanButtonHeight = smBrowser_Vorgaben_BrowserPlanButtonHeight
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "BrowserPlanButtonHeight", Value)
        End Set
    End Property

    Property Browser_Vorgaben_BrowserPlanButtonWidth(ByVal INIPath As String) As String
        Get
            smBrowser_Vorgaben_BrowserPlanButtonWidth = funIniWertLesen(INIPath, "Vorgaben", "BrowserPlanButtonWidth")
            Browser_Vorgaben_BrowserPlanButtonWidth = smBrowser_Vorgaben_BrowserPlanButtonWidth
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "BrowserPlanButtonWidth", Value)
        End Set
    End Property

    Property Browser_Vorgaben_BrowserPlanImage(ByVal INIPath As String) As String
        Get
            ' Maps to the short key Image in [Vorgaben], not to BrowserPlanImage, so a file edited
            ' by hand must use the key Image.
            smBrowser_Vorgaben_BrowserPlanImage = funIniWertLesen(INIPath, "Vorgaben", "Image")
            Browser_Vorgaben_BrowserPlanImage = smBrowser_Vorgaben_BrowserPlanImage
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "Image", Value)
        End Set
    End Property

    Property Browser_Vorgaben_BrowserPlanShort(ByVal INIPath As String) As String
        Get
            ' [Vorgaben] BrowserPlanShort, distinct from the [Programm] ShortEinAus entry behind
            ' Browser_Programm_ShortEinAus.
            smBrowser_Vorgaben_BrowserPlanShort = funIniWertLesen(INIPath, "Vorgaben", "BrowserPlanShort")
            Browser_Vorgaben_BrowserPlanShort = smBrowser_Vorgaben_BrowserPlanShort
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "BrowserPlanShort", Value)
        End Set
    End Property

    Property Browser_Vorgaben_AktivMakroVerz(ByVal INIPath As String) As String
        Get
            ' AktivMakroVerz and the AktivMakro key below are separate entries, so writing one
            ' does not change the other.
            smBrowser_Vorgaben_AktivMakroVerz = funIniWertLesen(INIPath, "Vorgaben", "AktivMakroVerz")
            Browser_Vorgaben_AktivMakroVerz = smBrowser_Vorgaben_AktivMakroVerz
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "AktivMakroVerz", Value)
        End Set
    End Property

    Property Browser_Vorgaben_AktivMakro(ByVal INIPath As String) As String
        Get
            smBrowser_Vorgaben_AktivMakro = funIniWertLesen(INIPath, "Vorgaben", "AktivMakro")
            Browser_Vorgaben_AktivMakro = smBrowser_Vorgaben_AktivMakro
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "AktivMakro", Value)
        End Set
    End Property

    Property Browser_Vorgaben_AktivEcscadMakro(ByVal INIPath As String) As String
        Get
            smBrowser_Vorgaben_AktivEcscadMakro = funIniWertLesen(INIPath, "Vorgaben", "AktivEcscadMakro")
            Browser_Vorgaben_AktivEcscadMakro = smBrowser_Vorgaben_AktivEcscadMakro
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Vorgaben", "AktivEcscadMakro", Value)
        End Set
    End Property

    '#####################################################################################################################################################################

    Property Browser_Plankopf_Layer(ByVal INIPath As String) As String
        Get
            ' Reads [Plankopf] Layer. Browser_Grundrisse_Layer reads the same key name from
            ' [Grundrisse].
            smBrowser_Plankopf_Layer = funIniWertLesen(INIPath, "Plankopf", "Layer")
            Browser_Plankopf_Layer = smBrowser_Plankopf_Layer
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Plankopf", "Layer", Value)
        End Set
    End Property

    Property Browser_Plankopf_Farbe(ByVal INIPath As String) As String
        Get
            smBrowser_Plankopf_Farbe = funIniWertLesen(INIPath, "Plankopf", "Farbe")
            Browser_Plankopf_Farbe = smBrowser_Plankopf_Farbe
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Plankopf", "Farbe", Value)
        End Set
    End Property

    '#####################################################################################################################################################################

    Property Browser_Grundrisse_Layer(ByVal INIPath As String) As String
        Get
            ' [Grundrisse] Layer here and [Grundrisse] Farbe below. An unset entry returns "",
            ' just as in [Plankopf].
            smBrowser_Grundrisse_Layer = funIniWertLesen(INIPath, "Grundrisse", "Layer")
            Browser_Grundrisse_Layer = smBrowser_Grundrisse_Layer
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Grundrisse", "Layer", Value)
        End Set
    End Property

    Property Browser_Grundrisse_Farbe(ByVal INIPath As String) As String
        Get
            smBrowser_Grundrisse_Farbe = funIniWertLesen(INIPath, "Grundrisse", "Farbe")
            Browser_Grundrisse_Farbe = smBrowser_Grundrisse_Farbe
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Grundrisse", "Farbe", Value)
        End Set
    End Property

    '#####################################################################################################################################################################

    Property Browser_Programm_AutocadStarten(ByVal INIPath As String) As String
        Get
            ' First [Programm] key. Every getter in this group passes the literal section
            ' Programm, which differs from ProgrammPath only by its suffix; a mismatch in the
            ' section string yields "" rather than an error.
            smBrowser_Programm_AutocadStarten = funIniWertLesen(INIPath, "Programm", "AutocadStarten")
            Browser_Programm_AutocadStarten = smBrowser_Programm_AutocadStarten
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "AutocadStarten", Value)
        End Set
    End Property

    Property Browser_Programm_BrowserPlan(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_BrowserPlan = funIniWertLesen(INIPath, "Programm", "BrowserPlan")
            Browser_Programm_BrowserPlan = smBrowser_Programm_BrowserPlan
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "BrowserPlan", Value)
        End Set
    End Property

    Property Browser_Programm_Sprache(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_Sprache = funIniWertLesen(INIPath, "Programm", "Sprache")
            Browser_Programm_Sprache = smBrowser_Programm_Sprache
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "Sprache", Value)
        End Set
    End Property

    Property Browser_Programm_AutocadVersion(ByVal INIPath As String) As String
        Get
            ' AutocadVersion and AutocadVersionGenau are separate keys, and the getter for one
            ' never falls back to the other.
            smBrowser_Programm_AutocadVersion = funIniWertLesen(INIPath, "Programm", "AutocadVersion")
            Browser_Programm_AutocadVersion = smBrowser_Programm_AutocadVersion
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "AutocadVersion", Value)
        End Set
    End Property

    Property Browser_Programm_AutocadVersionGenau(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_AutocadVersionGenau = funIniWertLesen(INIPath, "Programm", "AutocadVersionGenau")
            Browser_Programm_AutocadVersionGenau = smBrowser_Programm_AutocadVersionGenau
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "AutocadVersionGenau", Value)
        End Set
    End Property

    Property Browser_Programm_Version2007(ByVal INIPath As String) As String
        Get
            ' Version2007 and Version2006 are read as independent text entries in [Programm].
            smBrowser_Programm_Version2007 = funIniWertLesen(INIPath, "Programm", "Version2007")
            Browser_Programm_Version2007 = smBrowser_Programm_Version2007
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "Version2007", Value)
        End Set
    End Property

    Property Browser_Programm_Version2006(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_Version2006 = funIniWertLesen(INIPath, "Programm", "Version2006")
            Browser_Programm_Version2006 = smBrowser_Programm_Version2006
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "Version2006", Value)
        End Set
    End Property

    Property Browser_Programm_ArtikelDB(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_ArtikelDB = funIniWertLesen(INIPath, "Programm", "ArtikelDB")
            Browser_Programm_ArtikelDB = smBrowser_Programm_ArtikelDB
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "ArtikelDB", Value)
        End Set
    End Property

    Property Browser_Programm_RelativPause(ByVal INIPath As String) As String
        Get
            ' The Pause keys from RelativPause through AttributPause are six independent
            ' [Programm] entries. Each is returned exactly as the setter stored it after trimming.
            smBrowser_Programm_RelativPause = funIniWertLesen(INIPath, "Programm", "RelativPause")
            Browser_Programm_RelativPause = smBrowser_Programm_RelativPause
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "RelativPause", Value)
        End Set
    End Property

    Property Browser_Programm_ZentriertPause(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_ZentriertPause = funIniWertLesen(INIPath, "Programm", "ZentriertPause")
            Browser_Programm_ZentriertPause = smBrowser_Programm_ZentriertPause
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "ZentriertPause", Value)
        End Set
    End Property

    Property Browser_Programm_AnreihenPause(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_AnreihenPause = funIniWertLesen(INIPath, "Programm", "AnreihenPause")
            Browser_Programm_AnreihenPause = smBrowser_Programm_AnreihenPause
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "AnreihenPause", Value)
        End Set
    End Property

    Property Browser_Programm_FarbWechselPause(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_FarbWechselPause = funIniWertLesen(INIPath, "Programm", "FarbWechselPause")
            Browser_Programm_FarbWechselPause = smBrowser_Programm_FarbWechselPause
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "FarbWechselPause", Value)
        End Set
    End Property

    Property Browser_Programm_PlankopfPause(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_PlankopfPause = funIniWertLesen(INIPath, "Programm", "PlankopfPause")
            Browser_Programm_PlankopfPause = smBrowser_Programm_PlankopfPause
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "PlankopfPause", Value)
        End Set
    End Property

    Property Browser_Programm_AttributPause(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_AttributPause = funIniWertLesen(INIPath, "Programm", "AttributPause")
            Browser_Programm_AttributPause = smBrowser_Programm_AttributPause
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "AttributPause", Value)
        End Set
    End Property

    Property Browser_Programm_BrowserPlanLeft(ByVal INIPath As String) As String
        Get
            ' BrowserPlanLeft and BrowserPlanTop are stored as text. A numeric value reaches the
            ' setter only after conversion to a string, and a missing key reads back as "".
            smBrowser_Programm_BrowserPlanLeft = funIniWertLesen(INIPath, "Programm", "BrowserPlanLeft")
            Browser_Programm_BrowserPlanLeft = smBrowser_Programm_BrowserPlanLeft
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "BrowserPlanLeft", Value)
        End Set
    End Property

    Property Browser_Programm_BrowserPlanTop(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_BrowserPlanTop = funIniWertLesen(INIPath, "Programm", "BrowserPlanTop")
            Browser_Programm_BrowserPlanTop = smBrowser_Programm_BrowserPlanTop
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "BrowserPlanTop", Value)
        End Set
    End Property

    Property Browser_Programm_RelativX(ByVal INIPath As String) As String
        Get
            ' If a caller assigns a Double to RelativX or RelativY, the conversion to string uses
            ' the current culture. For example, 1.5 may be stored as 1,5, and the value must be
            ' converted back with the same culture.
            smBrowser_Programm_RelativX = funIniWertLesen(INIPath, "Programm", "RelativX")
            Browser_Programm_RelativX = smBrowser_Programm_RelativX
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "RelativX", Value)
        End Set
    End Property

    Property Browser_Programm_RelativY(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_RelativY = funIniWertLesen(INIPath, "Programm", "RelativY")
            Browser_Programm_RelativY = smBrowser_Programm_RelativY
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "RelativY", Value)
        End Set
    End Property

    Property Browser_Programm_SymbolX(ByVal INIPath As String) As String
        Get
            ' SymbolX and SymbolY are two independent [Programm] keys, so writing one leaves the
            ' other as it was.
            smBrowser_Programm_SymbolX = funIniWertLesen(INIPath, "Programm", "SymbolX")
            Browser_Programm_SymbolX = smBrowser_Programm_SymbolX
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "SymbolX", Value)
        End Set
    End Property

    Property Browser_Programm_SymbolY(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_SymbolY = funIniWertLesen(INIPath, "Programm", "SymbolY")
            Browser_Programm_SymbolY = smBrowser_Programm_SymbolY
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "SymbolY", Value)
        End Set
    End Property

    Property Browser_Programm_Verweis(ByVal INIPath As String) As String
        Get
            smBrowser_Programm_Verweis = funIniWertLesen(INIPath, "Programm", "Verweis")
            Browser_Programm_Verweis = smBrowser_Programm_Verweis
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "Verweis", Value)
        End Set
    End Property

    Property Browser_Programm_ShortEinAus(ByVal INIPath As String) As String
        Get
            ' [Programm] ShortEinAus, the last key of this section.
            smBrowser_Programm_ShortEinAus = funIniWertLesen(INIPath, "Programm", "ShortEinAus")
            Browser_Programm_ShortEinAus = smBrowser_Programm_ShortEinAus
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Programm", "ShortEinAus", Value)
        End Set
    End Property

    '--------------------------------------------------------------------------------------------------------------------------------------------------------------------------

    Property Browser_Projekt_Massstab(ByVal INIPath As String) As String
        Get
            ' First [Projekt] key. Each getter in this group reads one literal key from [Projekt]
            ' at the given path, with no caching between calls.
            smBrowser_Projekt_Massstab = funIniWertLesen(INIPath, "Projekt", "Massstab")
            Browser_Projekt_Massstab = smBrowser_Projekt_Massstab
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "Massstab", Value)
        End Set
    End Property

    Property Browser_Projekt_Aktuellscall(ByVal INIPath As String) As String
        Get
            ' Aktuellscall, Globalscall, Printscall and Symbolscall are four separate entries, and
            ' none is derived from another in this class.
            smBrowser_Projekt_Aktuellscall = funIniWertLesen(INIPath, "Projekt", "Aktuellscall")
            Browser_Projekt_Aktuellscall = smBrowser_Projekt_Aktuellscall
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "Aktuellscall", Value)
        End Set
    End Property

    Property Browser_Projekt_Globalscall(ByVal INIPath As String) As String
        Get
            smBrowser_Projekt_Globalscall = funIniWertLesen(INIPath, "Projekt", "Globalscall")
            Browser_Projekt_Globalscall = smBrowser_Projekt_Globalscall
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "Globalscall", Value)
        End Set
    End Property

    Property Browser_Projekt_Printscall(ByVal INIPath As String) As String
        Get
            smBrowser_Projekt_Printscall = funIniWertLesen(INIPath, "Projekt", "Printscall")
            Browser_Projekt_Printscall = smBrowser_Projekt_Printscall
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "Printscall", Value)
        End Set
    End Property

    Property Browser_Projekt_Symbolscall(ByVal INIPath As String) As String
        Get
            smBrowser_Projekt_Symbolscall = funIniWertLesen(INIPath, "Projekt", "Symbolscall")
            Browser_Projekt_Symbolscall = smBrowser_Projekt_Symbolscall
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "Symbolscall", Value)
        End Set
    End Property

    Property Browser_Projekt_LeitungStyle(ByVal INIPath As String) As String
        Get
            smBrowser_Projekt_LeitungStyle = funIniWertLesen(INIPath, "Projekt", "LeitungStyle")
            Browser_Projekt_LeitungStyle = smBrowser_Projekt_LeitungStyle
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "LeitungStyle", Value)
        End Set
    End Property

    Property Browser_Projekt_APUP(ByVal INIPath As String) As String
        Get
            smBrowser_Projekt_APUP = funIniWertLesen(INIPath, "Projekt", "APUP")
            Browser_Projekt_APUP = smBrowser_Projekt_APUP
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "APUP", Value)
        End Set
    End Property

    Property Browser_Projekt_SymboleinfügeArt(ByVal INIPath As String) As String
        Get
            ' The key SymboleinfügeArt contains ü. The key string here and in the setter must stay
            ' identical, character for character, or the getter returns "" for a value the setter
            ' wrote.
            smBrowser_Projekt_SymboleinfügeArt = funIniWertLesen(INIPath, "Projekt", "SymboleinfügeArt")
            Browser_Projekt_SymboleinfügeArt = smBrowser_Projekt_SymboleinfügeArt
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "SymboleinfügeArt", Value)
        End Set
    End Property

    Property Browser_Projekt_Font(ByVal INIPath As String) As String
        Get
            smBrowser_Projekt_Font = funIniWertLesen(INIPath, "Projekt", "Font")
            Browser_Projekt_Font = smBrowser_Projekt_Font
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "Font", Value)
        End Set
    End Property

    Property Browser_Projekt_Textgrösse(ByVal INIPath As String) As String
        Get
            ' The key Textgrösse is spelled with ö here and in the setter. A file entry spelled
            ' with oe would not match and would read as "".
            smBrowser_Projekt_Textgrösse = funIniWertLesen(INIPath, "Projekt", "Textgrösse")
            Browser_Projekt_Textgrösse = smBrowser_Projekt_Textgrösse
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "Textgrösse", Value)
        End Set
    End Property

    Property Browser_Projekt_Textvongruppe(ByVal INIPath As String) As String
        Get
            smBrowser_Projekt_Textvongruppe = funIniWertLesen(INIPath, "Projekt", "Textvongruppe")
            Browser_Projekt_Textvongruppe = smBrowser_Projekt_Textvongruppe
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "Textvongruppe", Value)
        End Set
    End Property

    Property Browser_Projekt_ApparateFilter1(ByVal INIPath As String) As String
        Get
            ' ApparateFilter1 to ApparateFilter4 are four fixed keys with no indexed access, so a
            ' fifth filter would need its own field and property.
            smBrowser_Projekt_ApparateFilter1 = funIniWertLesen(INIPath, "Projekt", "ApparateFilter1")
            Browser_Projekt_ApparateFilter1 = smBrowser_Projekt_ApparateFilter1
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "ApparateFilter1", Value)
        End Set
    End Property

    Property Browser_Projekt_ApparateFilter2(ByVal INIPath As String) As String
        Get
            smBrowser_Projekt_ApparateFilter2 = funIniWertLesen(INIPath, "Projekt", "ApparateFilter2")
            Browser_Projekt_ApparateFilter2 = smBrowser_Projekt_ApparateFilter2
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "ApparateFilter2", Value)
        End Set
    End Property

    Property Browser_Projekt_ApparateFilter3(ByVal INIPath As String) As String
        Get
            smBrowser_Projekt_ApparateFilter3 = funIniWertLesen(INIPath, "Projekt", "ApparateFilter3")
            Browser_Projekt_ApparateFilter3 = smBrowser_Projekt_ApparateFilter3
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "ApparateFilter3", Value)
        End Set
    End Property

    Property Browser_Projekt_ApparateFilter4(ByVal INIPath As String) As String
        Get
            smBrowser_Projekt_ApparateFilter4 = funIniWertLesen(INIPath, "Projekt", "ApparateFilter4")
            Browser_Projekt_ApparateFilter4 = smBrowser_Projekt_ApparateFilter4
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "ApparateFilter4", Value)
        End Set
    End Property

    Property Browser_Projekt_AktivProjekt(ByVal INIPath As String) As String
        Get
            ' Returns [Projekt] AktivProjekt as text, or "" when no entry exists.
            smBrowser_Projekt_AktivProjekt = funIniWertLesen(INIPath, "Projekt", "AktivProjekt")
            Browser_Projekt_AktivProjekt = smBrowser_Projekt_AktivProjekt
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "AktivProjekt", Value)
        End Set
    End Property

    Property Browser_Projekt_FromTemplate(ByVal INIPath As String) As String
        Get
            smBrowser_Projekt_FromTemplate = funIniWertLesen(INIPath, "Projekt", "FromTemplate")
            Browser_Projekt_FromTemplate = smBrowser_Projekt_FromTemplate
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Projekt", "FromTemplate", Value)
        End Set
    End Property

    '--------------------------------------------------------------------------------------------------------------------------------------------------------------------------

    Property Browser_Lizenzierung_Projektverwaltung(ByVal INIPath As String) As String
        Get
            ' Returns [Lizenzierung] Projektverwaltung as raw text. This class does not validate
            ' its content.
            smBrowser_Lizenzierung_Projektverwaltung = funIniWertLesen(INIPath, "Lizenzierung", "Projektverwaltung")
            Browser_Lizenzierung_Projektverwaltung = smBrowser_Lizenzierung_Projektverwaltung
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Lizenzierung", "Projektverwaltung", Value)
        End Set
    End Property

    Property Browser_Lizenzierung_BrowserPlan(ByVal INIPath As String) As String
        Get
            ' [Lizenzierung] BrowserPlan, a different entry from the [Programm] BrowserPlan behind
            ' Browser_Programm_BrowserPlan.
            smBrowser_Lizenzierung_BrowserPlan = funIniWertLesen(INIPath, "Lizenzierung", "BrowserPlan")
            Browser_Lizenzierung_BrowserPlan = smBrowser_Lizenzierung_BrowserPlan
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Lizenzierung", "BrowserPlan", Value)
        End Set
    End Property

    Property Browser_Lizenzierung_Auswertung(ByVal INIPath As String) As String
        Get
            smBrowser_Lizenzierung_Auswertung = funIniWertLesen(INIPath, "Lizenzierung", "Auswertung")
            Browser_Lizenzierung_Auswertung = smBrowser_Lizenzierung_Auswertung
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Lizenzierung", "Auswertung", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_DruckerName(ByVal INIPath As String) As String
        Get
            ' First [DruckerEinstellungen] key. All getters from here to FensterY2 pass this same
            ' section string.
            smBrowser_DruckerEinstellungen_DruckerName = funIniWertLesen(INIPath, "DruckerEinstellungen", "DruckerName")
            Browser_DruckerEinstellungen_DruckerName = smBrowser_DruckerEinstellungen_DruckerName
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "DruckerName", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_DruckerFormat(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_DruckerFormat = funIniWertLesen(INIPath, "DruckerEinstellungen", "DruckerFormat")
            Browser_DruckerEinstellungen_DruckerFormat = smBrowser_DruckerEinstellungen_DruckerFormat
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "DruckerFormat", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_DruckerAusrichtung(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_DruckerAusrichtung = funIniWertLesen(INIPath, "DruckerEinstellungen", "DruckerAusrichtung")
            Browser_DruckerEinstellungen_DruckerAusrichtung = smBrowser_DruckerEinstellungen_DruckerAusrichtung
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "DruckerAusrichtung", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_Plotstift(ByVal INIPath As String) As String
        Get
            ' [DruckerEinstellungen] Plotstift, separate from [PlotterEinstellungen] Plotstift.
            smBrowser_DruckerEinstellungen_Plotstift = funIniWertLesen(INIPath, "DruckerEinstellungen", "Plotstift")
            Browser_DruckerEinstellungen_Plotstift = smBrowser_DruckerEinstellungen_Plotstift
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "Plotstift", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_Plotbereich(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_Plotbereich = funIniWertLesen(INIPath, "DruckerEinstellungen", "Plotbereich")
            Browser_DruckerEinstellungen_Plotbereich = smBrowser_DruckerEinstellungen_Plotbereich
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "Plotbereich", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_GroesseAngepasst(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_GroesseAngepasst = funIniWertLesen(INIPath, "DruckerEinstellungen", "GroesseAngepasst")
            Browser_DruckerEinstellungen_GroesseAngepasst = smBrowser_DruckerEinstellungen_GroesseAngepasst
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "GroesseAngepasst", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_Plotmassstab(ByVal INIPath As String) As String
        Get
            ' Plotmassstab, Plotmassstab_Einheit and Plotmassstab_mm are three separate keys, and
            ' the class does not derive one from another.
            smBrowser_DruckerEinstellungen_Plotmassstab = funIniWertLesen(INIPath, "DruckerEinstellungen", "Plotmassstab")
            Browser_DruckerEinstellungen_Plotmassstab = smBrowser_DruckerEinstellungen_Plotmassstab
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "Plotmassstab", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_Plotabstand(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_Plotabstand = funIniWertLesen(INIPath, "DruckerEinstellungen", "Plotabstand")
            Browser_DruckerEinstellungen_Plotabstand = smBrowser_DruckerEinstellungen_Plotabstand
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "Plotabstand", Value)
        End Set
    End Property

    ''' <summary>
    ''' Plotabstand_X and Plotabstand_Y are independent of the Plotabstand key above, so writing
    ''' Plotabstand leaves them unchanged.
    ''' </summary>
    Property Browser_DruckerEinstellungen_Plotabstand_X(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_Plotabstand_X = funIniWertLesen(INIPath, "DruckerEinstellungen", "Plotabstand_X")
            Browser_DruckerEinstellungen_Plotabstand_X = smBrowser_DruckerEinstellungen_Plotabstand_X
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "Plotabstand_X", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_Plotabstand_Y(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_Plotabstand_Y = funIniWertLesen(INIPath, "DruckerEinstellungen", "Plotabstand_Y")
            Browser_DruckerEinstellungen_Plotabstand_Y = smBrowser_DruckerEinstellungen_Plotabstand_Y
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "Plotabstand_Y", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_Plotmassstab_Einheit(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_Plotmassstab_Einheit = funIniWertLesen(INIPath, "DruckerEinstellungen", "Plotmassstab_Einheit")
            Browser_DruckerEinstellungen_Plotmassstab_Einheit = smBrowser_DruckerEinstellungen_Plotmassstab_Einheit
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "Plotmassstab_Einheit", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_Plotmassstab_mm(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_Plotmassstab_mm = funIniWertLesen(INIPath, "DruckerEinstellungen", "Plotmassstab_mm")
            Browser_DruckerEinstellungen_Plotmassstab_mm = smBrowser_DruckerEinstellungen_Plotmassstab_mm
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "Plotmassstab_mm", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_FensterX1(ByVal INIPath As String) As String
        Get
            ' FensterX1, FensterY1, FensterX2 and FensterY2 are four separate text entries.
            ' Nothing here checks that they are present together or that they are numeric.
            smBrowser_DruckerEinstellungen_FensterX1 = funIniWertLesen(INIPath, "DruckerEinstellungen", "FensterX1")
            Browser_DruckerEinstellungen_FensterX1 = smBrowser_DruckerEinstellungen_FensterX1
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "FensterX1", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_FensterY1(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_FensterY1 = funIniWertLesen(INIPath, "DruckerEinstellungen", "FensterY1")
            Browser_DruckerEinstellungen_FensterY1 = smBrowser_DruckerEinstellungen_FensterY1
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "FensterY1", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_FensterX2(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_FensterX2 = funIniWertLesen(INIPath, "DruckerEinstellungen", "FensterX2")
            Browser_DruckerEinstellungen_FensterX2 = smBrowser_DruckerEinstellungen_FensterX2
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "FensterX2", Value)
        End Set
    End Property

    Property Browser_DruckerEinstellungen_FensterY2(ByVal INIPath As String) As String
        Get
            smBrowser_DruckerEinstellungen_FensterY2 = funIniWertLesen(INIPath, "DruckerEinstellungen", "FensterY2")
            Browser_DruckerEinstellungen_FensterY2 = smBrowser_DruckerEinstellungen_FensterY2
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DruckerEinstellungen", "FensterY2", Value)
        End Set
    End Property

    '##########################################################

    Property Browser_PlotterEinstellungen_PlotterName(ByVal INIPath As String) As String
        Get
            ' First [PlotterEinstellungen] key. Its value is read fresh from the file at INIPath
            ' on each call.
            smBrowser_PlotterEinstellungen_PlotterName = funIniWertLesen(INIPath, "PlotterEinstellungen", "PlotterName")
            Browser_PlotterEinstellungen_PlotterName = smBrowser_PlotterEinstellungen_PlotterName
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "PlotterEinstellungen", "PlotterName", Value)
        End Set
    End Property

    Property Browser_PlotterEinstellungen_PlotterFormat(ByVal INIPath As String) As String
        Get
            smBrowser_PlotterEinstellungen_PlotterFormat = funIniWertLesen(INIPath, "PlotterEinstellungen", "PlotterFormat")
            Browser_PlotterEinstellungen_PlotterFormat = smBrowser_PlotterEinstellungen_PlotterFormat
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "PlotterEinstellungen", "PlotterFormat", Value)
        End Set
    End Property

    Property Browser_PlotterEinstellungen_PlotterAusrichtung(ByVal INIPath As String) As String
        Get
            smBrowser_PlotterEinstellungen_PlotterAusrichtung = funIniWertLesen(INIPath, "PlotterEinstellungen", "PlotterAusrichtung")
            Browser_PlotterEinstellungen_PlotterAusrichtung = smBrowser_PlotterEinstellungen_PlotterAusrichtung
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "PlotterEinstellungen", "PlotterAusrichtung", Value)
        End Set
    End Property

    Property Browser_PlotterEinstellungen_Plotstift(ByVal INIPath As String) As String
        Get
            smBrowser_PlotterEinstellungen_Plotstift = funIniWertLesen(INIPath, "PlotterEinstellungen", "Plotstift")
            Browser_PlotterEinstellungen_Plotstift = smBrowser_PlotterEinstellungen_Plotstift
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "PlotterEinstellungen", "Plotstift", Value)
        End Set
    End Property

    Property Browser_PlotterEinstellungen_Plotmassstab(ByVal INIPath As String) As String
        Get
            ' [PlotterEinstellungen] Plotmassstab, independent of the key of the same name in
            ' [DruckerEinstellungen].
            smBrowser_PlotterEinstellungen_Plotmassstab = funIniWertLesen(INIPath, "PlotterEinstellungen", "Plotmassstab")
            Browser_PlotterEinstellungen_Plotmassstab = smBrowser_PlotterEinstellungen_Plotmassstab
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "PlotterEinstellungen", "Plotmassstab", Value)
        End Set
    End Property

    Property Browser_PlotterEinstellungen_LayoutName(ByVal INIPath As String) As String
        Get
            smBrowser_PlotterEinstellungen_LayoutName = funIniWertLesen(INIPath, "PlotterEinstellungen", "LayoutName")
            Browser_PlotterEinstellungen_LayoutName = smBrowser_PlotterEinstellungen_LayoutName
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "PlotterEinstellungen", "LayoutName", Value)
        End Set
    End Property

    Property Browser_PlotterEinstellungen_LayerName(ByVal INIPath As String) As String
        Get
            ' LayerName and LayerFarbe here belong to [PlotterEinstellungen], not to the [Layer]
            ' section read by Gruppe_Layer_Name and Gruppe_Layer_Farbe.
            smBrowser_PlotterEinstellungen_LayerName = funIniWertLesen(INIPath, "PlotterEinstellungen", "LayerName")
            Browser_PlotterEinstellungen_LayerName = smBrowser_PlotterEinstellungen_LayerName
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "PlotterEinstellungen", "LayerName", Value)
        End Set
    End Property

    Property Browser_PlotterEinstellungen_LayerFarbe(ByVal INIPath As String) As String
        Get
            smBrowser_PlotterEinstellungen_LayerFarbe = funIniWertLesen(INIPath, "PlotterEinstellungen", "LayerFarbe")
            Browser_PlotterEinstellungen_LayerFarbe = smBrowser_PlotterEinstellungen_LayerFarbe
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "PlotterEinstellungen", "LayerFarbe", Value)
        End Set
    End Property

    '#####################################################################################################################################################################

    Property Gruppe_Layer_Name(ByVal INIPath As String) As String
        Get
            ' [Layer] Name. This section also holds FreiLayerNameOK, which is reached through
            ' Gruppe_Symbolverhalten_FreiLayerNameOK further down.
            smGruppe_Layer_Name = funIniWertLesen(INIPath, "Layer", "Name")
            Gruppe_Layer_Name = smGruppe_Layer_Name
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Layer", "Name", Value)
        End Set
    End Property

    Property Gruppe_Layer_Farbe(ByVal INIPath As String) As String
        Get
            smGruppe_Layer_Farbe = funIniWertLesen(INIPath, "Layer", "Farbe")
            Gruppe_Layer_Farbe = smGruppe_Layer_Farbe
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Layer", "Farbe", Value)
        End Set
    End Property

    '#####################################################################################################################################################################

    Property Gruppe_SymEinfuegen_SymbolscallAktiv(ByVal INIPath As String) As String
        Get
            ' [SymEinfuegen] SymbolscallAktiv, separate from [Projekt] Symbolscall.
            smGruppe_SymEinfuegen_SymbolscallAktiv = funIniWertLesen(INIPath, "SymEinfuegen", "SymbolscallAktiv")
            Gruppe_SymEinfuegen_SymbolscallAktiv = smGruppe_SymEinfuegen_SymbolscallAktiv
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "SymEinfuegen", "SymbolscallAktiv", Value)
        End Set
    End Property

    Property Gruppe_SymEinfuegen_0_0(ByVal INIPath As String) As String
        Get
            ' The key is the literal text 0_0, and it is read and written as a string like any
            ' other key name.
            smGruppe_SymEinfuegen_0_0 = funIniWertLesen(INIPath, "SymEinfuegen", "0_0")
            Gruppe_SymEinfuegen_0_0 = smGruppe_SymEinfuegen_0_0
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "SymEinfuegen", "0_0", Value)
        End Set
    End Property

    Property Gruppe_SymEinfuegen_Fix(ByVal INIPath As String) As String
        Get
            smGruppe_SymEinfuegen_Fix = funIniWertLesen(INIPath, "SymEinfuegen", "Fix")
            Gruppe_SymEinfuegen_Fix = smGruppe_SymEinfuegen_Fix
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "SymEinfuegen", "Fix", Value)
        End Set
    End Property

    Property Gruppe_SymEinfuegen_Skalierung(ByVal INIPath As String) As String
        Get
            ' Skalierung and, below, Rotation are returned as text. A caller converting them with
            ' CDbl relies on the current culture's decimal separator.
            smGruppe_SymEinfuegen_Skalierung = funIniWertLesen(INIPath, "SymEinfuegen", "Skalierung")
            Gruppe_SymEinfuegen_Skalierung = smGruppe_SymEinfuegen_Skalierung
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "SymEinfuegen", "Skalierung", Value)
        End Set
    End Property

    Property Gruppe_SymEinfuegen_Rotation(ByVal INIPath As String) As String
        Get
            smGruppe_SymEinfuegen_Rotation = funIniWertLesen(INIPath, "SymEinfuegen", "Rotation")
            Gruppe_SymEinfuegen_Rotation = smGruppe_SymEinfuegen_Rotation
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "SymEinfuegen", "Rotation", Value)
        End Set
    End Property

    '#####################################################################################################################################################################

    Property Gruppe_Symbolverhalten_Osmode(ByVal INIPath As String) As String
        Get
            ' [Symbolverhalten] Osmode, separate from the [Leitungen] Osmode behind
            ' Gruppe_Leitungen_Osmode.
            smGruppe_Symbolverhalten_Osmode = funIniWertLesen(INIPath, "Symbolverhalten", "Osmode")
            Gruppe_Symbolverhalten_Osmode = smGruppe_Symbolverhalten_Osmode
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Symbolverhalten", "Osmode", Value)
        End Set
    End Property

    Property Gruppe_Symbolverhalten_fang(ByVal INIPath As String) As String
        Get
            ' The key fang is lowercase. Because the profile lookup ignores case, it also finds an
            ' entry spelled Fang in [Symbolverhalten], but never the one in [Leitungen].
            smGruppe_Symbolverhalten_fang = funIniWertLesen(INIPath, "Symbolverhalten", "fang")
            Gruppe_Symbolverhalten_fang = smGruppe_Symbolverhalten_fang
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Symbolverhalten", "fang", Value)
        End Set
    End Property

    Property Gruppe_Symbolverhalten_ortho(ByVal INIPath As String) As String
        Get
            smGruppe_Symbolverhalten_ortho = funIniWertLesen(INIPath, "Symbolverhalten", "ortho")
            Gruppe_Symbolverhalten_ortho = smGruppe_Symbolverhalten_ortho
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Symbolverhalten", "ortho", Value)
        End Set
    End Property

    '#####################################################################################################################################################################
    Property Gruppe_Leitungen_LayerNameBoden(ByVal INIPath As String) As String
        Get
            ' First of six [Leitungen] LayerName keys. Each suffix maps to exactly one key with
            ' the same suffix.
            smGruppe_Leitungen_LayerNameBoden = funIniWertLesen(INIPath, "Leitungen", "LayerNameBoden")
            Gruppe_Leitungen_LayerNameBoden = smGruppe_Leitungen_LayerNameBoden
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LayerNameBoden", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LayerNameDecke(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_LayerNameDecke = funIniWertLesen(INIPath, "Leitungen", "LayerNameDecke")
            Gruppe_Leitungen_LayerNameDecke = smGruppe_Leitungen_LayerNameDecke
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LayerNameDecke", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LayerNameWand(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_LayerNameWand = funIniWertLesen(INIPath, "Leitungen", "LayerNameWand")
            Gruppe_Leitungen_LayerNameWand = smGruppe_Leitungen_LayerNameWand
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LayerNameWand", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LayerNameHohldecke(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_LayerNameHohldecke = funIniWertLesen(INIPath, "Leitungen", "LayerNameHohldecke")
            Gruppe_Leitungen_LayerNameHohldecke = smGruppe_Leitungen_LayerNameHohldecke
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LayerNameHohldecke", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LayerNameHohlboden(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_LayerNameHohlboden = funIniWertLesen(INIPath, "Leitungen", "LayerNameHohlboden")
            Gruppe_Leitungen_LayerNameHohlboden = smGruppe_Leitungen_LayerNameHohlboden
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LayerNameHohlboden", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LayerNameErdung(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_LayerNameErdung = funIniWertLesen(INIPath, "Leitungen", "LayerNameErdung")
            Gruppe_Leitungen_LayerNameErdung = smGruppe_Leitungen_LayerNameErdung
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LayerNameErdung", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LinienTypBoden(ByVal INIPath As String) As String
        Get
            ' The LinienTyp keys use the same six suffixes as the LayerName keys, but the class
            ' keeps no link between them beyond the naming.
            smGruppe_Leitungen_LinienTypBoden = funIniWertLesen(INIPath, "Leitungen", "LinienTypBoden")
            Gruppe_Leitungen_LinienTypBoden = smGruppe_Leitungen_LinienTypBoden
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LinienTypBoden", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LinienTypDecke(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_LinienTypDecke = funIniWertLesen(INIPath, "Leitungen", "LinienTypDecke")
            Gruppe_Leitungen_LinienTypDecke = smGruppe_Leitungen_LinienTypDecke
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LinienTypDecke", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LinienTypWand(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_LinienTypWand = funIniWertLesen(INIPath, "Leitungen", "LinienTypWand")
            Gruppe_Leitungen_LinienTypWand = smGruppe_Leitungen_LinienTypWand
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LinienTypWand", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LinienTypHohldecke(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_LinienTypHohldecke = funIniWertLesen(INIPath, "Leitungen", "LinienTypHohldecke")
            Gruppe_Leitungen_LinienTypHohldecke = smGruppe_Leitungen_LinienTypHohldecke
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LinienTypHohldecke", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LinienTypHohlboden(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_LinienTypHohlboden = funIniWertLesen(INIPath, "Leitungen", "LinienTypHohlboden")
            Gruppe_Leitungen_LinienTypHohlboden = smGruppe_Leitungen_LinienTypHohlboden
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LinienTypHohlboden", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LinienTypErdung(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_LinienTypErdung = funIniWertLesen(INIPath, "Leitungen", "LinienTypErdung")
            Gruppe_Leitungen_LinienTypErdung = smGruppe_Leitungen_LinienTypErdung
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LinienTypErdung", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_LayerFarbe(ByVal INIPath As String) As String
        Get
            ' A single [Leitungen] LayerFarbe key serves all six suffixes, and there is no
            ' per-suffix LayerFarbe key.
            smGruppe_Leitungen_LayerFarbe = funIniWertLesen(INIPath, "Leitungen", "LayerFarbe")
            Gruppe_Leitungen_LayerFarbe = smGruppe_Leitungen_LayerFarbe
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "LayerFarbe", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_Osmode(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_Osmode = funIniWertLesen(INIPath, "Leitungen", "Osmode")
            Gruppe_Leitungen_Osmode = smGruppe_Leitungen_Osmode
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "Osmode", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_Fang(ByVal INIPath As String) As String
        Get
            smGruppe_Leitungen_Fang = funIniWertLesen(INIPath, "Leitungen", "Fang")
            Gruppe_Leitungen_Fang = smGruppe_Leitungen_Fang
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "Fang", Value)
        End Set
    End Property

    Property Gruppe_Leitungen_Ortho(ByVal INIPath As String) As String
        Get
            ' Gruppe_Leitungen_Ortho and Kanal_Leitungen_Ortho read and write the same [Leitungen]
            ' Ortho entry. Given the same path, a Set through either one is seen by a Get through
            ' the other.
            smGruppe_Leitungen_Ortho = funIniWertLesen(INIPath, "Leitungen", "Ortho")
            Gruppe_Leitungen_Ortho = smGruppe_Leitungen_Ortho
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "Ortho", Value)
        End Set
    End Property

    Property Gruppe_Symbolverhalten_FreiLayerNameOK(ByVal INIPath As String) As String
        Get
            ' Reads the Layer section, not Symbolverhalten, despite the property's name. The
            ' setter writes the same [Layer] FreiLayerNameOK entry.
            smGruppe_Symbolverhalten_FreiLayerNameOK = funIniWertLesen(INIPath, "Layer", "FreiLayerNameOK")
            Gruppe_Symbolverhalten_FreiLayerNameOK = smGruppe_Symbolverhalten_FreiLayerNameOK
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Layer", "FreiLayerNameOK", Value)
        End Set
    End Property

    '#####################################################################################################################################################################

    Property Gruppe_DateinLink(ByVal INIPath As String) As String
        Get
            ' The section is DateinLink and the key is the fixed word Status, which does not
            ' appear in the property's name.
            smGruppe_DateinLink = funIniWertLesen(INIPath, "DateinLink", "Status")
            Gruppe_DateinLink = smGruppe_DateinLink
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "DateinLink", "Status", Value)
        End Set
    End Property

    '##########################################################
    Property Kanal_Leitungen_Ortho(ByVal INIPath As String) As String
        Get
            ' Reads the same entry as Gruppe_Leitungen_Ortho but fills its own field,
            ' smKanal_Leitungen_Ortho. The two fields can therefore differ if only one property
            ' has been read since the last write.
            smKanal_Leitungen_Ortho = funIniWertLesen(INIPath, "Leitungen", "Ortho")
            Kanal_Leitungen_Ortho = smKanal_Leitungen_Ortho
        End Get
        Set(ByVal Value As String)
            subIniWertSchreiben(INIPath, "Leitungen", "Ortho", Value)
        End Set
    End Property

    '#####################################################################################################################################################################

End Class
