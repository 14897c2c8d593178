namespace EvroTix.Resources {
    
    
    /// <summary>
    ///   Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    /// </summary>
    // Diese Klasse wurde von der StronglyTypedResourceBuilder automatisch generiert
    // -Klasse über ein Tool wie ResGen oder Visual Studio automatisch generiert.
    // Um Änderungen hinzuzufügen oder zu entfernen, bearbeiten Sie die .ResX-Datei und führen Sie dann ResGen
    // mit der /str-Option erneut aus, oder erstellen Sie Ihr VS-Projekt neu.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class VelvaTro {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal VelvaTro() {
        }
        
        /// <summary>
        ///   Gibt die zwischengespeicherte ResourceManager-Instanz zur√ºck, die von dieser Klasse verwendet wird.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("EvroTix.Resources.VelvaTro", typeof(VelvaTro).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Überschreibt die aktuelle Thread-CurrentUICulture-Eigenschaft für alle
        ///   Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Alle / ohne Parameter ähnelt.
        /// </summary>
        internal static string AllButParams {
            get {
                return ResourceManager.GetString("AllButParams", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Alle ähnelt.
        /// </summary>
        internal static string btnAll {
            get {
                return ResourceManager.GetString("btnAll", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Schließen ähnelt.
        /// </summary>
        internal static string btnClose {
            get {
                return ResourceManager.GetString("btnClose", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Löschen ähnelt.
        /// </summary>
        internal static string btnDelete {
            get {
                return ResourceManager.GetString("btnDelete", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Keine ähnelt.
        /// </summary>
        internal static string btnNone {
            get {
                return ResourceManager.GetString("btnNone", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Homepage ähnelt.
        /// </summary>
        internal static string buttonWebsite {
            get {
                return ResourceManager.GetString("buttonWebsite", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Familientyp-Parameter auf Duplikate prüfen ähnelt.
        /// </summary>
        internal static string checkFamilyTypeParameterGUIDs {
            get {
                return ResourceManager.GetString("checkFamilyTypeParameterGUIDs", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Als Text in die Zwischenablage kopieren ähnelt.
        /// </summary>
        internal static string CopyToClipboard {
            get {
                return ResourceManager.GetString("CopyToClipboard", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Definitions GUID ähnelt.
        /// </summary>
        internal static string DefinitionGuid {
            get {
                return ResourceManager.GetString("DefinitionGuid", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Energieanalyse löschen ähnelt.
        /// </summary>
        internal static string DeleteEnergyAnalysis {
            get {
                return ResourceManager.GetString("DeleteEnergyAnalysis", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Energie-Modell löschen ähnelt.
        /// </summary>
        internal static string deleteEnergyModel {
            get {
                return ResourceManager.GetString("deleteEnergyModel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Materialien löschen ähnelt.
        /// </summary>
        internal static string DeleteMaterials {
            get {
                return ResourceManager.GetString("DeleteMaterials", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Parameter löschen? (Kann nicht rückgängig gemacht werden) ähnelt.
        /// </summary>
        internal static string DeleteParametersConfirm {
            get {
                return ResourceManager.GetString("DeleteParametersConfirm", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Projektparameter löschen ähnelt.
        /// </summary>
        internal static string DeleteProjectParams {
            get {
                return ResourceManager.GetString("DeleteProjectParams", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Gemeinsam genutzter Parameter löschen ähnelt.
        /// </summary>
        internal static string deleteSharedParameter {
            get {
                return ResourceManager.GetString("deleteSharedParameter", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Standardmaterialien löschen ähnelt.
        /// </summary>
        internal static string deleteStandardMaterials {
            get {
                return ResourceManager.GetString("deleteStandardMaterials", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Lösche Materialien ähnelt.
        /// </summary>
        internal static string DeletingMaterials {
            get {
                return ResourceManager.GetString("DeletingMaterials", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Projektparameter löschen ähnelt.
        /// </summary>
        internal static string DeletingProjectParams {
            get {
                return ResourceManager.GetString("DeletingProjectParams", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Konfigurationsdatei bearbeiten ähnelt.
        /// </summary>
        internal static string dialogConfiguration {
            get {
                return ResourceManager.GetString("dialogConfiguration", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Email ähnelt.
        /// </summary>
        internal static string email {
            get {
                return ResourceManager.GetString("email", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Energieanalyse gelöscht ähnelt.
        /// </summary>
        internal static string EnergyAnalysisDeletedMsg {
            get {
                return ResourceManager.GetString("EnergyAnalysisDeletedMsg", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Familienname ähnelt.
        /// </summary>
        internal static string FamilyName {
            get {
                return ResourceManager.GetString("FamilyName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Anwendungsmanager ähnelt.
        /// </summary>
        internal static string FormWindowTitle {
            get {
                return ResourceManager.GetString("FormWindowTitle", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Freischalten ähnelt.
        /// </summary>
        internal static string freischalten {
            get {
                return ResourceManager.GetString("freischalten", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Hilfsfunktionen ähnelt.
        /// </summary>
        internal static string helperFunctions {
            get {
                return ResourceManager.GetString("helperFunctions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Ist gemeinsam verwendet ähnelt.
        /// </summary>
        internal static string IsShared {
            get {
                return ResourceManager.GetString("IsShared", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Typparameter ähnelt.
        /// </summary>
        internal static string IsTypePrameter {
            get {
                return ResourceManager.GetString("IsTypePrameter", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Vorhandene Parameter ähnelt.
        /// </summary>
        internal static string LabelAvailableItems {
            get {
                return ResourceManager.GetString("LabelAvailableItems", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Anzahl - ähnelt.
        /// </summary>
        internal static string LabelCount {
            get {
                return ResourceManager.GetString("LabelCount", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Log-Datei ähnelt.
        /// </summary>
        internal static string logFile {
            get {
                return ResourceManager.GetString("logFile", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Handbuch ähnelt.
        /// </summary>
        internal static string manual {
            get {
                return ResourceManager.GetString("manual", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Revit Werkzeuge Handbuch ähnelt.
        /// </summary>
        internal static string manual_exe {
            get {
                return ResourceManager.GetString("manual_exe", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die .Net Viewer ähnelt.
        /// </summary>
        internal static string netViewer {
            get {
                return ResourceManager.GetString("netViewer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die OK ähnelt.
        /// </summary>
        internal static string OK {
            get {
                return ResourceManager.GetString("OK", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Nur Projektparameter ähnelt.
        /// </summary>
        internal static string OnlyProjectParams {
            get {
                return ResourceManager.GetString("OnlyProjectParams", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Parameter GUID ähnelt.
        /// </summary>
        internal static string ParameterGuid {
            get {
                return ResourceManager.GetString("ParameterGuid", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Parameter Name ähnelt.
        /// </summary>
        internal static string ParameterName {
            get {
                return ResourceManager.GetString("ParameterName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Proxy-Einstellungen ähnelt.
        /// </summary>
        internal static string proxy {
            get {
                return ResourceManager.GetString("proxy", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Ergebnisse&apos; was in die Zwischenablage geschrieben wird ähnelt.
        /// </summary>
        internal static string ResultsInClipboard {
            get {
                return ResourceManager.GetString("ResultsInClipboard", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Revit-Werkzeuge ähnelt.
        /// </summary>
        internal static string revitTools {
            get {
                return ResourceManager.GetString("revitTools", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Ribbonkonfiguration ähnelt.
        /// </summary>
        internal static string ribbonConfiguration {
            get {
                return ResourceManager.GetString("ribbonConfiguration", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Werkzeugkonfiguration ähnelt.
        /// </summary>
        internal static string ribbonOptions {
            get {
                return ResourceManager.GetString("ribbonOptions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Support ähnelt.
        /// </summary>
        internal static string support {
            get {
                return ResourceManager.GetString("support", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Tab Name ähnelt.
        /// </summary>
        internal static string TabName {
            get {
                return ResourceManager.GetString("TabName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Lizenzbedingungen ähnelt.
        /// </summary>
        internal static string termsOfUse {
            get {
                return ResourceManager.GetString("termsOfUse", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Revit Werkzeuge Handbuch ähnelt.
        /// </summary>
        internal static string ToolsHandbook {
            get {
                return ResourceManager.GetString("ToolsHandbook", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Eingebaute Handbuch wurde nicht in diesem Installierten Verzeichnis gefunden ähnelt.
        /// </summary>
        internal static string ToolsHandbookNotFound {
            get {
                return ResourceManager.GetString("ToolsHandbookNotFound", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Alle vorhandenen ausgewählten Parameter gelöscht! ähnelt.
        /// </summary>
        internal static string TskContentAllDeleted {
            get {
                return ResourceManager.GetString("TskContentAllDeleted", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Vorhandene Parameter löschen? ähnelt.
        /// </summary>
        internal static string TskContentDelete {
            get {
                return ResourceManager.GetString("TskContentDelete", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Parameter konnten nicht gelöscht werden: Überprüfen Sie, ob die Projektdatei schreibgeschützt oder Parameter nicht verwendet ist ähnelt.
        /// </summary>
        internal static string TskContentError {
            get {
                return ResourceManager.GetString("TskContentError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die TDie gewählten Parameter sind im Projekt nicht vorhanden! ähnelt.
        /// </summary>
        internal static string TskContentNoneDeleted {
            get {
                return ResourceManager.GetString("TskContentNoneDeleted", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Alle gewählten Parameter wurden gelöscht! ähnelt.
        /// </summary>
        internal static string TskTitleallDeleted {
            get {
                return ResourceManager.GetString("TskTitleallDeleted", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Parameter eliminieren ähnelt.
        /// </summary>
        internal static string TskTitleDelete {
            get {
                return ResourceManager.GetString("TskTitleDelete", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Parameter ähnelt.
        /// </summary>
        internal static string TskTitleError {
            get {
                return ResourceManager.GetString("TskTitleError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Typ-Name ähnelt.
        /// </summary>
        internal static string TypeName {
            get {
                return ResourceManager.GetString("TypeName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Revit 2016 ähnelt.
        /// </summary>
        internal static string V2016 {
            get {
                return ResourceManager.GetString("V2016", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Revit 2017 ähnelt.
        /// </summary>
        internal static string V2017 {
            get {
                return ResourceManager.GetString("V2017", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Revit 2018 ähnelt.
        /// </summary>
        internal static string V2018 {
            get {
                return ResourceManager.GetString("V2018", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Revit 2019 ähnelt.
        /// </summary>
        internal static string V2019 {
            get {
                return ResourceManager.GetString("V2019", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Revit 2020 ähnelt.
        /// </summary>
        internal static string V2020 {
            get {
                return ResourceManager.GetString("V2020", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Sucht eine lokalisierte Zeichenfolge, die Webseite ähnelt.
        /// </summary>
        internal static string website {
            get {
                return ResourceManager.GetString("website", resourceCulture);
            }
        }
    }
}
