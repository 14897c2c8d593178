namespace OpeningsTransfer.Resources {
    using System;
    
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class VelvaTro {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal VelvaTro() {
        }
        
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("OpeningsTransfer.Resources.VelvaTro", typeof(VelvaTro).Assembly);
                }
                return resourceMan;
            }
        }
        
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to All elements exported..
        /// </summary>
        internal static string AllExported {
            get {
                return ResourceManager.GetString("AllExported", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Cancel export.
        /// </summary>
        internal static string CancelExport {
            get {
                return ResourceManager.GetString("CancelExport", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Cancel import.
        /// </summary>
        internal static string CancelImport {
            get {
                return ResourceManager.GetString("CancelImport", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Openings Database.
        /// </summary>
        internal static string DbFilename {
            get {
                return ResourceManager.GetString("DbFilename", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Modified externally.
        /// </summary>
        internal static string ElementModifiedExtern {
            get {
                return ResourceManager.GetString("ElementModifiedExtern", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Modified in project.
        /// </summary>
        internal static string ElementModifiedIntern {
            get {
                return ResourceManager.GetString("ElementModifiedIntern", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} of {1} elements processed.
        /// </summary>
        internal static string ElementsCreated {
            get {
                return ResourceManager.GetString("ElementsCreated", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} of {1} elements edited.
        /// </summary>
        internal static string ElementsEdited {
            get {
                return ResourceManager.GetString("ElementsEdited", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} family types not found in the project. Continue?.
        /// </summary>
        internal static string ElementsNotFoundMsg {
            get {
                return ResourceManager.GetString("ElementsNotFoundMsg", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Export elements.
        /// </summary>
        internal static string ExportElements {
            get {
                return ResourceManager.GetString("ExportElements", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} of {1} families exported.
        /// </summary>
        internal static string FamiliesExported {
            get {
                return ResourceManager.GetString("FamiliesExported", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Families not found.
        /// </summary>
        internal static string FamiliesNotFound {
            get {
                return ResourceManager.GetString("FamiliesNotFound", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Some families could not be found in the database..
        /// </summary>
        internal static string FamiliesNotFoundMsg {
            get {
                return ResourceManager.GetString("FamiliesNotFoundMsg", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Family.
        /// </summary>
        internal static string FamilyName {
            get {
                return ResourceManager.GetString("FamilyName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to No CAx openings in the project..
        /// </summary>
        internal static string NoCaxElementsInProject {
            get {
                return ResourceManager.GetString("NoCaxElementsInProject", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Read Only.
        /// </summary>
        internal static string OT_read {
            get {
                return ResourceManager.GetString("OT_read", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Write Only.
        /// </summary>
        internal static string OT_write {
            get {
                return ResourceManager.GetString("OT_write", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Exchange.
        /// </summary>
        internal static string OT_xchange {
            get {
                return ResourceManager.GetString("OT_xchange", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} openings listed.
        /// </summary>
        internal static string OpeningsListed {
            get {
                return ResourceManager.GetString("OpeningsListed", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Overlapping elements.
        /// </summary>
        internal static string OverlappingElements {
            get {
                return ResourceManager.GetString("OverlappingElements", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Request Handler.
        /// </summary>
        internal static string RequestHandlerName {
            get {
                return ResourceManager.GetString("RequestHandlerName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} elements changed in the project, {1} rows changed in the database..
        /// </summary>
        internal static string ResultCmdMsg1 {
            get {
                return ResourceManager.GetString("ResultCmdMsg1", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} new elements overlap existing ones. Delete the new duplicates?.
        /// </summary>
        internal static string ResultMsg {
            get {
                return ResourceManager.GetString("ResultMsg", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Deleted: {0}.
        /// </summary>
        internal static string ResultMsg2 {
            get {
                return ResourceManager.GetString("ResultMsg2", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to VelvaTro.
        /// </summary>
        internal static string RibbonTabName {
            get {
                return ResourceManager.GetString("RibbonTabName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Create db Elements.
        /// </summary>
        internal static string createDbElements {
            get {
                return ResourceManager.GetString("createDbElements", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Deselect All.
        /// </summary>
        internal static string deselectAll {
            get {
                return ResourceManager.GetString("deselectAll", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Exit.
        /// </summary>
        internal static string exit {
            get {
                return ResourceManager.GetString("exit", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Height/Width (H/W).
        /// </summary>
        internal static string heightWidth {
            get {
                return ResourceManager.GetString("heightWidth", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Highlite Elements.
        /// </summary>
        internal static string highliteElements {
            get {
                return ResourceManager.GetString("highliteElements", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to In Structural.
        /// </summary>
        internal static string inStructural {
            get {
                return ResourceManager.GetString("inStructural", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Length.
        /// </summary>
        internal static string length {
            get {
                return ResourceManager.GetString("length", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Level.
        /// </summary>
        internal static string level {
            get {
                return ResourceManager.GetString("level", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Load Bearing.
        /// </summary>
        internal static string loadBearing {
            get {
                return ResourceManager.GetString("loadBearing", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Match.
        /// </summary>
        internal static string match {
            get {
                return ResourceManager.GetString("match", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to No Element selected.
        /// </summary>
        internal static string noElementSelected {
            get {
                return ResourceManager.GetString("noElementSelected", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Not in Db.
        /// </summary>
        internal static string notInDb {
            get {
                return ResourceManager.GetString("notInDb", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Not In Project.
        /// </summary>
        internal static string notInProject {
            get {
                return ResourceManager.GetString("notInProject", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Not in Structural.
        /// </summary>
        internal static string notInStructural {
            get {
                return ResourceManager.GetString("notInStructural", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Project not stored..
        /// </summary>
        internal static string projectNotStoredMsg {
            get {
                return ResourceManager.GetString("projectNotStoredMsg", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Project not Stored.
        /// </summary>
        internal static string projectNotStoredTitle {
            get {
                return ResourceManager.GetString("projectNotStoredTitle", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Refresh Db.
        /// </summary>
        internal static string refreshDb {
            get {
                return ResourceManager.GetString("refreshDb", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Section.
        /// </summary>
        internal static string section {
            get {
                return ResourceManager.GetString("section", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Select All.
        /// </summary>
        internal static string selectAll {
            get {
                return ResourceManager.GetString("selectAll", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Select element(s) in list to highlite.
        /// </summary>
        internal static string selectElementInList {
            get {
                return ResourceManager.GetString("selectElementInList", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Sync with Db.
        /// </summary>
        internal static string syncWithDB {
            get {
                return ResourceManager.GetString("syncWithDB", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Sync with new Db.
        /// </summary>
        internal static string syncWithNewDb {
            get {
                return ResourceManager.GetString("syncWithNewDb", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Thickness.
        /// </summary>
        internal static string thickness {
            get {
                return ResourceManager.GetString("thickness", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Write to Db.
        /// </summary>
        internal static string writeToDatabase {
            get {
                return ResourceManager.GetString("writeToDatabase", resourceCulture);
            }
        }
    }
}
