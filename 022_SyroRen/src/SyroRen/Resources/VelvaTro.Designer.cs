namespace SyroRen.Resources {
    /// <summary>
    ///   Classe di risorse fortemente tipizzata per la ricerca di stringhe localizzate e così via.
    /// </summary>
    // Questa classe è stata generata automaticamente dalla classe StronglyTypedResourceBuilder.
    // tramite uno strumento quale ResGen o Visual Studio.
    // Per aggiungere o rimuovere un membro, modificare il file con estensione ResX e quindi rieseguire ResGen
    // con l'opzione /str oppure ricompilare il progetto VS.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class VelvaTro {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal VelvaTro() {
        }
        
        /// <summary>
        ///   Restituisce l'istanza di ResourceManager nella cache utilizzata da questa classe.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("SyroRen.Resources.VelvaTro", typeof(VelvaTro).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Esegue l'override della proprietà CurrentUICulture del thread corrente per tutte le
        ///   ricerche di risorse eseguite utilizzando questa classe di risorse fortemente tipizzata.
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
        ///   Cerca una stringa localizzata simile a Openings Preparation.
        /// </summary>
        internal static string ApplicationName {
            get {
                return ResourceManager.GetString("ApplicationName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Cancel.
        /// </summary>
        internal static string Cancel {
            get {
                return ResourceManager.GetString("Cancel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Create db Elements.
        /// </summary>
        internal static string createDbElements {
            get {
                return ResourceManager.GetString("createDbElements", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Openings Database.
        /// </summary>
        internal static string DbFilename {
            get {
                return ResourceManager.GetString("DbFilename", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Deselect All.
        /// </summary>
        internal static string deselectAll {
            get {
                return ResourceManager.GetString("deselectAll", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Elements overlap.
        /// </summary>
        internal static string ElementsOverlap {
            get {
                return ResourceManager.GetString("ElementsOverlap", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Exit.
        /// </summary>
        internal static string exit {
            get {
                return ResourceManager.GetString("exit", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Height/Width (H/W).
        /// </summary>
        internal static string heightWidth {
            get {
                return ResourceManager.GetString("heightWidth", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Highlite Elements.
        /// </summary>
        internal static string highliteElements {
            get {
                return ResourceManager.GetString("highliteElements", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a In Structural.
        /// </summary>
        internal static string inStructural {
            get {
                return ResourceManager.GetString("inStructural", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Length.
        /// </summary>
        internal static string length {
            get {
                return ResourceManager.GetString("length", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Level.
        /// </summary>
        internal static string level {
            get {
                return ResourceManager.GetString("level", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Load Bearing.
        /// </summary>
        internal static string loadBearing {
            get {
                return ResourceManager.GetString("loadBearing", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Custom.
        /// </summary>
        internal static string Location_Custom {
            get {
                return ResourceManager.GetString("Location_Custom", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a General.
        /// </summary>
        internal static string Location_General {
            get {
                return ResourceManager.GetString("Location_General", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Project.
        /// </summary>
        internal static string Location_Project {
            get {
                return ResourceManager.GetString("Location_Project", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Match.
        /// </summary>
        internal static string match {
            get {
                return ResourceManager.GetString("match", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Invalid path or filename when writing to file..
        /// </summary>
        internal static string Msg_ErrorDuringFileSaving {
            get {
                return ResourceManager.GetString("Msg_ErrorDuringFileSaving", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Invalid argument received. Please check paths and filters.
        /// </summary>
        internal static string Msg_InvalidArgument {
            get {
                return ResourceManager.GetString("Msg_InvalidArgument", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a The setup file is invalid or corrupted..
        /// </summary>
        internal static string Msg_InvalidSetupFile {
            get {
                return ResourceManager.GetString("Msg_InvalidSetupFile", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a User does not have authorization to open the selected file.
        /// </summary>
        internal static string Msg_OpenPermissionRequired {
            get {
                return ResourceManager.GetString("Msg_OpenPermissionRequired", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a User does not have authorization to save or overwrite the selected file.
        /// </summary>
        internal static string Msg_SavePermissionRequired {
            get {
                return ResourceManager.GetString("Msg_SavePermissionRequired", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Setup file not found. Please check the Location General setting..
        /// </summary>
        internal static string Msg_SetupFileNotFound {
            get {
                return ResourceManager.GetString("Msg_SetupFileNotFound", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a No Element selected.
        /// </summary>
        internal static string noElementSelected {
            get {
                return ResourceManager.GetString("noElementSelected", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Not Equal.
        /// </summary>
        internal static string notEqual {
            get {
                return ResourceManager.GetString("notEqual", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Not in Db.
        /// </summary>
        internal static string notInDb {
            get {
                return ResourceManager.GetString("notInDb", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Not In Project.
        /// </summary>
        internal static string notInProject {
            get {
                return ResourceManager.GetString("notInProject", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Not in Structural.
        /// </summary>
        internal static string notInStructural {
            get {
                return ResourceManager.GetString("notInStructural", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a a parameter to export as {0} is not defined or has either a null or empty value.
        /// </summary>
        internal static string NullOrEmptyParameter {
            get {
                return ResourceManager.GetString("NullOrEmptyParameter", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a OK.
        /// </summary>
        internal static string OK {
            get {
                return ResourceManager.GetString("OK", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Read Only.
        /// </summary>
        internal static string OT_read {
            get {
                return ResourceManager.GetString("OT_read", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Write Only.
        /// </summary>
        internal static string OT_write {
            get {
                return ResourceManager.GetString("OT_write", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Project not stored.
        ///Please store the project before proceeding with transfer..
        /// </summary>
        internal static string projectNotStoredMsg {
            get {
                return ResourceManager.GetString("projectNotStoredMsg", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Project not Stored.
        /// </summary>
        internal static string projectNotStoredTitle {
            get {
                return ResourceManager.GetString("projectNotStoredTitle", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Refresh Db.
        /// </summary>
        internal static string refreshDb {
            get {
                return ResourceManager.GetString("refreshDb", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Request Handler.
        /// </summary>
        internal static string RequestHandlerName {
            get {
                return ResourceManager.GetString("RequestHandlerName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a OT Settings.
        /// </summary>
        internal static string RibbonOptions {
            get {
                return ResourceManager.GetString("RibbonOptions", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a VelvaTro.
        /// </summary>
        internal static string RibbonTabName {
            get {
                return ResourceManager.GetString("RibbonTabName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Section.
        /// </summary>
        internal static string section {
            get {
                return ResourceManager.GetString("section", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Select All.
        /// </summary>
        internal static string selectAll {
            get {
                return ResourceManager.GetString("selectAll", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Select element(s) in list to highlite.
        /// </summary>
        internal static string selectElementInList {
            get {
                return ResourceManager.GetString("selectElementInList", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Select elements to highlite.
        /// </summary>
        internal static string selectElements {
            get {
                return ResourceManager.GetString("selectElements", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Settings.
        /// </summary>
        internal static string SettingsForm_Title {
            get {
                return ResourceManager.GetString("SettingsForm_Title", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Sync with Db.
        /// </summary>
        internal static string syncWithDB {
            get {
                return ResourceManager.GetString("syncWithDB", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Sync with new Db.
        /// </summary>
        internal static string syncWithNewDb {
            get {
                return ResourceManager.GetString("syncWithNewDb", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Thickness.
        /// </summary>
        internal static string thickness {
            get {
                return ResourceManager.GetString("thickness", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Cerca una stringa localizzata simile a Write to Db.
        /// </summary>
        internal static string writeToDatabase {
            get {
                return ResourceManager.GetString("writeToDatabase", resourceCulture);
            }
        }
    }
}
