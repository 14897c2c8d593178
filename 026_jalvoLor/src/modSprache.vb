' Loads the user-interface texts for the chosen language and spreads them over the program's
' windows and shared string fields. subSpracheBestimmen reads the language name from the local INI
' through clsINI and sets strCfgPath to the matching cfg file beside the running assembly.
' subSprache and subSpracheToolTipDialoge each call subSpracheBestimmen first, so every read uses
' the current language, and then pull numbered keys from that cfg. subSprache writes straight into
' the controls of one form picked by name. subSpracheToolTipDialoge fills the module's public
' dialog and tooltip strings, which other code reads later.
Imports System.IO
Imports TinINI


''' <summary>
''' Every Public member here is a shared global, so the strings keep the language that was loaded
''' last until one of the loader subs runs again.
''' </summary>
Module modSprache
    ''' <summary>
    ''' strDialog1 to strDialog23 take keys "1" to "23" of section "Dialoge" in the language cfg;
    ''' they are set only by subSpracheToolTipDialoge and hold Nothing, the String default, until it
    ''' has run once.
    ''' </summary>
    Public strDialog1 As String
    Public strDialog2 As String
    Public strDialog3 As String
    Public strDialog4 As String
    Public strDialog5 As String
    Public strDialog6 As String
    Public strDialog7 As String
    Public strDialog8 As String
    Public strDialog9 As String
    Public strDialog10 As String
    Public strDialog11 As String
    Public strDialog12 As String
    Public strDialog13 As String
    Public strDialog14 As String
    Public strDialog15 As String
    Public strDialog16 As String
    Public strDialog17 As String
    Public strDialog18 As String
    Public strDialog19 As String
    Public strDialog20 As String
    Public strDialog21 As String
    Public strDialog22 As String
    Public strDialog23 As String

    ''' <summary>
    ''' strToolTip1 to strToolTip30 take keys "1" to "30" of section "ToolTip" the same way; a
    ''' language switch does not change them until subSpracheToolTipDialoge is called again.
    ''' </summary>
    Public strToolTip1 As String
    Public strToolTip2 As String
    Public strToolTip3 As String
    Public strToolTip4 As String
    Public strToolTip5 As String
    Public strToolTip6 As String
    Public strToolTip7 As String
    Public strToolTip8 As String
    Public strToolTip9 As String
    Public strToolTip10 As String
    Public strToolTip11 As String
    Public strToolTip12 As String
    Public strToolTip13 As String
    Public strToolTip14 As String
    Public strToolTip15 As String
    Public strToolTip16 As String
    Public strToolTip17 As String
    Public strToolTip18 As String
    Public strToolTip19 As String
    Public strToolTip20 As String
    Public strToolTip21 As String
    Public strToolTip22 As String
    Public strToolTip23 As String
    Public strToolTip24 As String
    Public strToolTip25 As String
    Public strToolTip26 As String
    Public strToolTip27 As String
    Public strToolTip28 As String
    Public strToolTip29 As String
    Public strToolTip30 As String

    ''' <summary>
    ''' Sets the shared strSprache and strCfgPath, and changes nothing else. A stored language is
    ''' read through the indexed property Browser_Programm_Sprache, which takes the local INI path
    ''' as its argument; the same property is also written here.
    ''' </summary>
    Public Sub subSpracheBestimmen()

        ' A new clsINI is created per call, and no reader state is kept between calls.
        Dim myINI As New clsINI

        ' Sprache aus INI auslesen
        strSprache = myINI.Browser_Programm_Sprache(strBrowserLokalINIPath)

        ' An empty language entry is taken as a first run: "deutsch" is written back into the
        ' local INI so later reads find it, and it is also used at once, so the Select below
        ' always has a name to match.
        If strSprache = "" Then
            myINI.Browser_Programm_Sprache(strBrowserLokalINIPath) = "deutsch"
            strSprache = "deutsch"
        End If

        ' Each known name maps to one cfg file in the assembly's directory. For example,
        ' strSprache = "italiano" gives strCfgPath = the assembly folder & strTrennzeichen &
        ' "jalvoLor_It.cfg". A name that matches none of the cases leaves strCfgPath as it was
        ' before this call.
        Select Case strSprache
            Case "deutsch"
                ' The directory comes from the location of the executing assembly and not from the
                ' working directory, so the cfg files have to sit next to the assembly however the
                ' program is started.
                strCfgPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & strTrennzeichen & "jalvoLor_De.cfg"
            Case "francaise"
                strCfgPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & strTrennzeichen & "jalvoLor_Fr.cfg"
            Case "italiano"
                strCfgPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & strTrennzeichen & "jalvoLor_It.cfg"
            Case "english"
                strCfgPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & strTrennzeichen & "jalvoLor_en.cfg"
            Case ""
                MessageBox.Show("Fehler!! Sprache existiert nicht bitte in den Optionen auswählen.")
                Exit Sub
        End Select

    End Sub

    ''' <summary>
    ''' Localizes one window, chosen by strMaskenName, by setting its captions, headers and contents
    ''' from the INI data; a name with no Case changes no control, though the language is still
    ''' determined again. The form variables such as mywpfJalvoLor must already refer to the loaded
    ''' window when this runs.
    ''' </summary>
    Public Sub subSprache(strMaskenName As String)

        Dim myINI As New clsINI
        ' This has to come before any read, because every read below except the TabConfig ones
        ' uses strCfgPath, which this call sets from the stored language.
        subSpracheBestimmen()

        Select Case strMaskenName
            Case "MaskewpfJalvoLor"
                ' These seven ribbon tab headers come from section "TabConfig" of the local INI,
                ' not from the language cfg, so their names stay the same whichever language is
                ' chosen.
                mywpfJalvoLor.RibbonTabAlle.Header = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "AlleName")
                mywpfJalvoLor.RibbonTabAr.Header = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ArName")
                mywpfJalvoLor.RibbonTabHeizung.Header = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "HzName")
                mywpfJalvoLor.RibbonTabLuft.Header = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "LuName")
                mywpfJalvoLor.RibbonTabWasser.Header = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "SaName")
                mywpfJalvoLor.RibbonTabGas.Header = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "GaName")
                mywpfJalvoLor.RibbonTabElektro.Header = myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ElName")

                ' Only these two ribbon tabs take their headers from the language cfg, section
                ' "MaskewpfJalvoLor", keys "1" and "2".
                mywpfJalvoLor.RibbonTabRevitFamily.Header = myINI.funIniWertLesen(strCfgPath, "MaskewpfJalvoLor", "1")
                mywpfJalvoLor.RibbonTabTool.Header = myINI.funIniWertLesen(strCfgPath, "MaskewpfJalvoLor", "2")
            ' The options window reads section "MaskewpfTinOption". Keys are not consecutive (for
            ' instance 3 is followed by 10, and 22 by 33), so each control is tied to a fixed key
            ' number, and the cfg files for all four languages must use the same numbers.
            Case "MaskewpfTinOption"
                mywpfTinOption.Title = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "1")
                mywpfTinOption.TabAnzeige.Header = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "2")
                mywpfTinOption.TabSpeichern.Header = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "3")
                mywpfTinOption.TabPrjFa.Header = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "10")
                mywpfTinOption.lblTabTitelAnzeiget.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "11")
                mywpfTinOption.grbSprache.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "12")
                ' The four language radio buttons get their captions from the current language's
                ' cfg too, so each option is labelled in the language now in use.
                mywpfTinOption.rdbDeutsch.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "13")
                mywpfTinOption.rdbFrancaise.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "14")
                mywpfTinOption.rdbItaliano.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "15")
                mywpfTinOption.rdbEnglish.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "16")
                mywpfTinOption.grbTabConfig.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "17")
                mywpfTinOption.gvcTabName.Header = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "18")
                mywpfTinOption.lblTabTitelSpeichern.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "19")
                mywpfTinOption.grbPfade.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "20")
                mywpfTinOption.lblFamilienProjektBox.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "21")
                mywpfTinOption.lblFamilienFirma.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "22")
                mywpfTinOption.lblTabTitelPrjFa.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "33")
                mywpfTinOption.grblPrjFaVorschau.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "34")
                mywpfTinOption.chkAnzeigeFamilyTextAndImage.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "35")
                mywpfTinOption.chkAnzeigeFamilyTooltip.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "36")
                mywpfTinOption.cmdOK.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "37")
                mywpfTinOption.cmdCancel.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "38")
                mywpfTinOption.grbButtonSize.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "39")
                mywpfTinOption.lblButtonSize.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "40")

                mywpfTinOption.lblFirmaTemplate.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "41")
                mywpfTinOption.chkFirmaTemplate.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "42")
                mywpfTinOption.grbFirmaTemplate.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "43")
                ' The tab header and the title label below it read the same key, so the two always
                ' show the same text.
                mywpfTinOption.TabLiveUpdate.Header = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "45")
                mywpfTinOption.lblTabTitelLiveUpdate.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "45")
                mywpfTinOption.grblLiveUpdate.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "46")
                mywpfTinOption.rdbLiveUpdateShowON.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "47")
                mywpfTinOption.rdbLiveUpdateShow1.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "48")
                mywpfTinOption.rdbLiveUpdateShowOff.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinOption", "49")
            ' The rows placement window reads section "MaskewpfELAnreihen"; keys 13 and 15 are not
            ' read here, so nothing from them reaches this window.
            Case "MaskewpfELAnreihen"
                mywpfTinELAnreihen.Title = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "1")
                mywpfTinELAnreihen.grbArt.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "2")
                mywpfTinELAnreihen.optAutoAbstand.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "3")
                mywpfTinELAnreihen.optAbstandSymetrisch.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "4")
                mywpfTinELAnreihen.optSymbolAbstand.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "5")
                mywpfTinELAnreihen.optWandAbstand.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "6")
                mywpfTinELAnreihen.optSymWandAbstand.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "7")
                mywpfTinELAnreihen.lblInfo1.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "8")
                mywpfTinELAnreihen.lblSymAbstand.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "9")
                mywpfTinELAnreihen.lblWandAbstand.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "10")
                mywpfTinELAnreihen.lblSpalten.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "11")
                mywpfTinELAnreihen.lblZeilen.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "12")
                mywpfTinELAnreihen.lblVersatz.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "14")
                mywpfTinELAnreihen.optVersetzt.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "16")

                ' The new-room and new-points labels use keys 17 and 18; their order in the cfg
                ' must match this code, not the order of the controls on screen.
                mywpfTinELAnreihen.lblNewRoom.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "17")
                mywpfTinELAnreihen.lblNewPoints.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "18")

                mywpfTinELAnreihen.optVersetztSymAbstand.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "19")
                mywpfTinELAnreihen.optAutoAnzahl.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "20")
                mywpfTinELAnreihen.lblCancel.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfELAnreihen", "21")

            ' The switch group window has five system groups built the same way; each group reuses
            ' keys "3" to "6" for its frame, check box and two labels, so changing one of those
            ' keys changes all five groups at once.
            Case "MaskewpfTinELSwitchGroup"
                mywpfTinELSwitchGroup.Title = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "1")
                mywpfTinELSwitchGroup.lblTabSetting.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "2")
                ' The group number is added in code rather than stored in the cfg. For example, if
                ' key "3" holds "System", the frames read "System 1" up to "System 5".
                mywpfTinELSwitchGroup.grbTabSettingsSystem1.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "3") & " 1"
                mywpfTinELSwitchGroup.chkSystemShow1.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "4")
                mywpfTinELSwitchGroup.lblFamilyGroupSystem1.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "5")
                mywpfTinELSwitchGroup.lblSystemText1.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "6")
                mywpfTinELSwitchGroup.grbTabSettingsSystem2.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "3") & " 2"
                mywpfTinELSwitchGroup.chkSystemShow2.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "4")
                mywpfTinELSwitchGroup.lblFamilyGroupSystem2.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "5")
                mywpfTinELSwitchGroup.lblSystemText2.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "6")
                mywpfTinELSwitchGroup.grbTabSettingsSystem3.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "3") & " 3"
                mywpfTinELSwitchGroup.chkSystemShow3.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "4")
                mywpfTinELSwitchGroup.lblFamilyGroupSystem3.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "5")
                mywpfTinELSwitchGroup.lblSystemText3.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "6")
                mywpfTinELSwitchGroup.grbTabSettingsSystem4.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "3") & " 4"
                mywpfTinELSwitchGroup.chkSystemShow4.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "4")
                mywpfTinELSwitchGroup.lblFamilyGroupSystem4.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "5")
                mywpfTinELSwitchGroup.lblSystemText4.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "6")
                mywpfTinELSwitchGroup.grbTabSettingsSystem5.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "3") & " 5"
                mywpfTinELSwitchGroup.chkSystemShow5.Content = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "4")
                mywpfTinELSwitchGroup.lblFamilyGroupSystem5.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "5")
                mywpfTinELSwitchGroup.lblSystemText5.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "6")
                ' From here on most keys apply to one control each, apart from the repeated raster
                ' blocks and the copy labels below.
                mywpfTinELSwitchGroup.grbTabSystem.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "7")
                mywpfTinELSwitchGroup.lblSystemSearch.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "8")

                mywpfTinELSwitchGroup.lblSystemOffsetGround.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "9")

                mywpfTinELSwitchGroup.lblSystemFrame.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "11")

                ' The four raster blocks, 01 to 04, share keys "12", "13" and "14" for the raster,
                ' height offset and width offset labels, so only the control names tell them
                ' apart.
                mywpfTinELSwitchGroup.lblSystemRaster01.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "12")
                mywpfTinELSwitchGroup.lblSystemOffset01H.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "13")
                mywpfTinELSwitchGroup.lblSystemOffset01B.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "14")

                mywpfTinELSwitchGroup.lblSystemRaster02.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "12")
                mywpfTinELSwitchGroup.lblSystemOffset02H.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "13")
                mywpfTinELSwitchGroup.lblSystemOffset02B.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "14")

                mywpfTinELSwitchGroup.lblSystemRaster03.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "12")
                mywpfTinELSwitchGroup.lblSystemOffset03H.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "13")
                mywpfTinELSwitchGroup.lblSystemOffset03B.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "14")

                mywpfTinELSwitchGroup.lblSystemRaster04.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "12")
                mywpfTinELSwitchGroup.lblSystemOffset04H.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "13")
                mywpfTinELSwitchGroup.lblSystemOffset04B.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "14")

                ' Keys "15" to "19" cover the save, door offset, start-left, start-right and
                ' cancel labels, one key each.
                mywpfTinELSwitchGroup.lblSystemSave.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "15")
                mywpfTinELSwitchGroup.lblSystemOffsetDoor.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "16")
                mywpfTinELSwitchGroup.lblStartLeft.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "17")
                mywpfTinELSwitchGroup.lblStartRight.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "18")
                mywpfTinELSwitchGroup.lblCancel.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "19")
                ' Key "20" labels the copy control and all four offset copy labels, so all five
                ' show the same text.
                mywpfTinELSwitchGroup.lblSystemCopy.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "20")
                mywpfTinELSwitchGroup.lblSystemOffset1Copy.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "20")
                mywpfTinELSwitchGroup.lblSystemOffset2Copy.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "20")
                mywpfTinELSwitchGroup.lblSystemOffset3Copy.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "20")
                mywpfTinELSwitchGroup.lblSystemOffset4Copy.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "20")
                ' Key "21" is the last one read for this window, and the Select ends without a
                ' Case Else.
                mywpfTinELSwitchGroup.lblSystemReplace.Text = myINI.funIniWertLesen(strCfgPath, "MaskewpfTinELSwitchGroup", "21")

        End Select
    End Sub

    ''' <summary>
    ''' Fills the 23 dialog strings and the 30 tooltip strings for the current language. It reads
    ''' keys only from the language cfg and sets no controls, so callers must read the fields after
    ''' calling it to get the new texts.
    ''' </summary>
    Public Sub subSpracheToolTipDialoge()
        Dim myINI As New clsINI
        ' Run first so strCfgPath matches the stored language. Otherwise the strings would come
        ' from the cfg of an earlier language, or from no cfg at all if strCfgPath was never set.
        subSpracheBestimmen()

        ' Dialoge MessageBox
        strDialog1 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "1")
        ' Each field's number is the key it reads in section "Dialoge", e.g. strDialog2 comes from
        ' key "2"; keep that match when adding entries.
        strDialog2 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "2")
        strDialog3 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "3")
        strDialog4 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "4")
        strDialog5 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "5")
        strDialog6 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "6")
        strDialog7 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "7")
        strDialog8 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "8")
        strDialog9 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "9")
        strDialog10 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "10")
        strDialog11 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "11")
        strDialog12 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "12")
        strDialog13 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "13")
        strDialog14 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "14")
        strDialog15 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "15")
        strDialog16 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "16")
        strDialog17 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "17")
        strDialog18 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "18")
        strDialog19 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "19")
        strDialog20 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "20")
        strDialog21 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "21")
        strDialog22 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "22")
        ' Key "23" is the last dialog key read; a higher key in the cfg reaches no field unless a
        ' field and a line are added here.
        strDialog23 = myINI.funIniWertLesen(strCfgPath, "Dialoge", "23")
        ' ToolTips Ansicht
        strToolTip1 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "1")
        ' The tooltip fields follow the same number-to-key rule in section "ToolTip", e.g.
        ' strToolTip2 comes from key "2".
        strToolTip2 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "2")
        strToolTip3 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "3")
        strToolTip4 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "4")
        strToolTip5 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "5")
        strToolTip6 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "6")
        strToolTip7 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "7")
        strToolTip8 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "8")
        strToolTip9 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "9")
        strToolTip10 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "10")
        strToolTip11 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "11")
        strToolTip12 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "12")
        strToolTip13 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "13")
        strToolTip14 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "14")
        strToolTip15 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "15")
        strToolTip16 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "16")
        strToolTip17 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "17")
        strToolTip18 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "18")
        strToolTip19 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "19")
        strToolTip20 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "20")
        strToolTip21 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "21")
        strToolTip22 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "22")
        strToolTip23 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "23")
        strToolTip24 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "24")
        strToolTip25 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "25")
        strToolTip26 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "26")
        strToolTip27 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "27")
        strToolTip28 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "28")
        strToolTip29 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "29")
        ' Key "30" is the highest tooltip key read. A new tooltip needs a new Public field at the
        ' top of the module, a line here, and an entry under the same key in every language cfg.
        strToolTip30 = myINI.funIniWertLesen(strCfgPath, "ToolTip", "30")

    End Sub

End Module
