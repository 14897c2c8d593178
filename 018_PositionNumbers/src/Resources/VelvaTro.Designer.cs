namespace PositionNumbers.Resources {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class VelvaTro {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal VelvaTro() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("PositionNumbers.Resources.VelvaTro", typeof(VelvaTro).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        internal static string arbitrarySelection {
            get {
                return ResourceManager.GetString("arbitrarySelection", resourceCulture);
            }
        }

        internal static string automatic {
            get {
                return ResourceManager.GetString("automatic", resourceCulture);
            }
        }

        internal static string autoSetPosNumber {
            get {
                return ResourceManager.GetString("autoSetPosNumber", resourceCulture);
            }
        }

        internal static string autoUpdate {
            get {
                return ResourceManager.GetString("autoUpdate", resourceCulture);
            }
        }

        internal static string buttonCancel {
            get {
                return ResourceManager.GetString("buttonCancel", resourceCulture);
            }
        }

        internal static string byHand {
            get {
                return ResourceManager.GetString("byHand", resourceCulture);
            }
        }

        internal static string change {
            get {
                return ResourceManager.GetString("change", resourceCulture);
            }
        }

        internal static string changeModify {
            get {
                return ResourceManager.GetString("changeModify", resourceCulture);
            }
        }

        internal static string changePlantName {
            get {
                return ResourceManager.GetString("changePlantName", resourceCulture);
            }
        }

        internal static string changingRegion {
            get {
                return ResourceManager.GetString("changingRegion", resourceCulture);
            }
        }

        internal static string close {
            get {
                return ResourceManager.GetString("close", resourceCulture);
            }
        }

        internal static string ConfigDialog {
            get {
                return ResourceManager.GetString("ConfigDialog", resourceCulture);
            }
        }

        internal static string createPosNumbers {
            get {
                return ResourceManager.GetString("createPosNumbers", resourceCulture);
            }
        }

        internal static string deletePlant {
            get {
                return ResourceManager.GetString("deletePlant", resourceCulture);
            }
        }

        internal static string deletePosNumbers {
            get {
                return ResourceManager.GetString("deletePosNumbers", resourceCulture);
            }
        }

        internal static string ElementSystemName {
            get {
                return ResourceManager.GetString("ElementSystemName", resourceCulture);
            }
        }

        internal static string Error {
            get {
                return ResourceManager.GetString("Error", resourceCulture);
            }
        }

        internal static string gbPlantName {
            get {
                return ResourceManager.GetString("gbPlantName", resourceCulture);
            }
        }

        internal static string gbPosNumbers {
            get {
                return ResourceManager.GetString("gbPosNumbers", resourceCulture);
            }
        }

        internal static string increment {
            get {
                return ResourceManager.GetString("increment", resourceCulture);
            }
        }

        internal static string labelAbbrevName {
            get {
                return ResourceManager.GetString("labelAbbrevName", resourceCulture);
            }
        }

        internal static string newNumber {
            get {
                return ResourceManager.GetString("newNumber", resourceCulture);
            }
        }

        internal static string newPlantName {
            get {
                return ResourceManager.GetString("newPlantName", resourceCulture);
            }
        }

        internal static string oldNumber {
            get {
                return ResourceManager.GetString("oldNumber", resourceCulture);
            }
        }

        internal static string oldPlantName {
            get {
                return ResourceManager.GetString("oldPlantName", resourceCulture);
            }
        }

        internal static string onlySysAbbrev {
            get {
                return ResourceManager.GetString("onlySysAbbrev", resourceCulture);
            }
        }

        internal static string overwritePosNr {
            get {
                return ResourceManager.GetString("overwritePosNr", resourceCulture);
            }
        }

        internal static string plantName {
            get {
                return ResourceManager.GetString("plantName", resourceCulture);
            }
        }

        internal static string PlantParamName {
            get {
                return ResourceManager.GetString("PlantParamName", resourceCulture);
            }
        }

        internal static string PositionNumbers {
            get {
                return ResourceManager.GetString("PositionNumbers", resourceCulture);
            }
        }

        internal static string posNrManually {
            get {
                return ResourceManager.GetString("posNrManually", resourceCulture);
            }
        }

        internal static string PosNrParamName {
            get {
                return ResourceManager.GetString("PosNrParamName", resourceCulture);
            }
        }

        internal static string PosNrTooltipFormat {
            get {
                return ResourceManager.GetString("PosNrTooltipFormat", resourceCulture);
            }
        }

        internal static string posNrUpdate {
            get {
                return ResourceManager.GetString("posNrUpdate", resourceCulture);
            }
        }

        internal static string RequestHandlerName {
            get {
                return ResourceManager.GetString("RequestHandlerName", resourceCulture);
            }
        }

        internal static string RibbonTabName {
            get {
                return ResourceManager.GetString("RibbonTabName", resourceCulture);
            }
        }

        internal static string selectPlant {
            get {
                return ResourceManager.GetString("selectPlant", resourceCulture);
            }
        }

        internal static string selectPosNumbers {
            get {
                return ResourceManager.GetString("selectPosNumbers", resourceCulture);
            }
        }

        internal static string selectStart {
            get {
                return ResourceManager.GetString("selectStart", resourceCulture);
            }
        }

        internal static string SelectStartElement {
            get {
                return ResourceManager.GetString("SelectStartElement", resourceCulture);
            }
        }

        internal static string selectStartElementLsec {
            get {
                return ResourceManager.GetString("selectStartElementLsec", resourceCulture);
            }
        }

        internal static string setPosNumber {
            get {
                return ResourceManager.GetString("setPosNumber", resourceCulture);
            }
        }

        internal static string SharedParameterPath {
            get {
                return ResourceManager.GetString("SharedParameterPath", resourceCulture);
            }
        }

        internal static string showTooltip3D {
            get {
                return ResourceManager.GetString("showTooltip3D", resourceCulture);
            }
        }

        internal static string startNumber {
            get {
                return ResourceManager.GetString("startNumber", resourceCulture);
            }
        }

        internal static string SystemNames {
            get {
                return ResourceManager.GetString("SystemNames", resourceCulture);
            }
        }

        internal static string SystemNameTooltipFormat {
            get {
                return ResourceManager.GetString("SystemNameTooltipFormat", resourceCulture);
            }
        }

        internal static string Title {
            get {
                return ResourceManager.GetString("Title", resourceCulture);
            }
        }

        internal static string wholePlant {
            get {
                return ResourceManager.GetString("wholePlant", resourceCulture);
            }
        }
    }
}
