namespace SOLNENIA.Resources {
    /// <summary>
    ///   常に型指定されたリソース クラスなどのためのコード。これは StronglyTypedResourceBuilder クラス、
    ///   または ResGen やビジュアル スタジオのようなツールによって Msbuild によって自動生成されました。
    ///
    ///   メンバーを追加または削除するには、.Resx ファイルを編集して、その後 /str オプションで ResGen を実行するか、または
    ///   VS プロジェクトをビルドし直します。
    /// </summary>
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
        ///   このクラスで使用されているキャッシュされた ResourceManager インスタンスを返します。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("HZK.Resources.VelvaTro", typeof(VelvaTro).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   このリソース クラスを使用して、すべての資源検索に現在のスレッドの CurrentUICulture
        ///   プロパティをオーバーライドします。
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

        internal static string AdjustLength {
            get {
                return ResourceManager.GetString("AdjustLength", resourceCulture);
            }
        }
        
        internal static string AutoFindPipe {
            get {
                return ResourceManager.GetString("AutoFindPipe", resourceCulture);
            }
        }

        internal static string AutomaticallyFindCollisions {
            get {
                return ResourceManager.GetString("AutomaticallyFindCollisions", resourceCulture);
            }
        }
        
        internal static string BeamDontHitWall {
            get {
                return ResourceManager.GetString("BeamDontHitWall", resourceCulture);
            }
        }
        
        internal static string BeamHitWallMepElement {
            get {
                return ResourceManager.GetString("BeamHitWallMepElement", resourceCulture);
            }
        }
        
        internal static string BypassChannels {
            get {
                return ResourceManager.GetString("BypassChannels", resourceCulture);
            }
        }
        
        internal static string BypassChannelsOptions {
            get {
                return ResourceManager.GetString("BypassChannelsOptions", resourceCulture);
            }
        }
        
        internal static string BypassFamilyNames {
            get {
                return ResourceManager.GetString("BypassFamilyNames", resourceCulture);
            }
        }
        
        internal static string BypassTopRight {
            get {
                return ResourceManager.GetString("BypassTopRight", resourceCulture);
            }
        }
        
        internal static string Configuration {
            get {
                return ResourceManager.GetString("Configuration", resourceCulture);
            }
        }
        
        internal static string ConnectHeating {
            get {
                return ResourceManager.GetString("ConnectHeating", resourceCulture);
            }
        }
        
        internal static string ConnectMultiselect {
            get {
                return ResourceManager.GetString("ConnectMultiselect", resourceCulture);
            }
        }

        internal static string CopyHeating {
            get {
                return ResourceManager.GetString("CopyHeating", resourceCulture);
            }
        }
        
        internal static string CopyHeatingWithLink2Pipe {
            get {
                return ResourceManager.GetString("CopyHeatingWithLink2Pipe", resourceCulture);
            }
        }
        
        internal static string CopyObject {
            get {
                return ResourceManager.GetString("CopyObject", resourceCulture);
            }
        }
        
        internal static string CopyUnderneathWindow {
            get {
                return ResourceManager.GetString("CopyUnderneathWindow", resourceCulture);
            }
        }
        
        internal static string DontShowDialog {
            get {
                return ResourceManager.GetString("DontShowDialog", resourceCulture);
            }
        }
        
        internal static string HeatingHasNoLevel {
            get {
                return ResourceManager.GetString("HeatingHasNoLevel", resourceCulture);
            }
        }
        
        internal static string LinkedWindows {
            get {
                return ResourceManager.GetString("LinkedWindows", resourceCulture);
            }
        }
        
        internal static string Offset {
            get {
                return ResourceManager.GetString("Offset", resourceCulture);
            }
        }
        
        internal static string RedirectChannel {
            get {
                return ResourceManager.GetString("RedirectChannel", resourceCulture);
            }
        }
        
        internal static string redirectTopRight {
            get {
                return ResourceManager.GetString("redirectTopRight", resourceCulture);
            }
        }
        
        internal static string RibbonOptions {
            get {
                return ResourceManager.GetString("RibbonOptions", resourceCulture);
            }
        }
        
        internal static string SelectAllWindows {
            get {
                return ResourceManager.GetString("SelectAllWindows", resourceCulture);
            }
        }
        
        internal static string SelectBypassingChannels {
            get {
                return ResourceManager.GetString("SelectBypassingChannels", resourceCulture);
            }
        }
        
        internal static string SelectChannel {
            get {
                return ResourceManager.GetString("SelectChannel", resourceCulture);
            }
        }
        
        internal static string SelectConnectedChannels {
            get {
                return ResourceManager.GetString("SelectConnectedChannels", resourceCulture);
            }
        }
        
        internal static string SelectHeating {
            get {
                return ResourceManager.GetString("SelectHeating", resourceCulture);
            }
        }
        
        internal static string SelectionContainsMoreThanTwoElements {
            get {
                return ResourceManager.GetString("SelectionContainsMoreThanTwoElements", resourceCulture);
            }
        }

        internal static string SelectMultiple {
            get {
                return ResourceManager.GetString("SelectMultiple", resourceCulture);
            }
        }
        
        internal static string SelectMultipleHeatings {
            get {
                return ResourceManager.GetString("SelectMultipleHeatings", resourceCulture);
            }
        }
        
        internal static string SelectObstacles {
            get {
                return ResourceManager.GetString("SelectObstacles", resourceCulture);
            }
        }
        
        internal static string SelectOneHeating {
            get {
                return ResourceManager.GetString("SelectOneHeating", resourceCulture);
            }
        }
        
        internal static string SelectWindow {
            get {
                return ResourceManager.GetString("SelectWindow", resourceCulture);
            }
        }
        
        internal static string SelectWindowsGroup {
            get {
                return ResourceManager.GetString("SelectWindowsGroup", resourceCulture);
            }
        }
        
        internal static string Title {
            get {
                return ResourceManager.GetString("Title", resourceCulture);
            }
        }
        
        internal static string TooltipConfigHZK {
            get {
                return ResourceManager.GetString("TooltipConfigHZK", resourceCulture);
            }
        }
        
        internal static string WindowConfigTitle {
            get {
                return ResourceManager.GetString("WindowConfigTitle", resourceCulture);
            }
        }
        
        internal static string WindowHasNoWidthInfo {
            get {
                return ResourceManager.GetString("WindowHasNoWidthInfo", resourceCulture);
            }
        }
        
        internal static string WithBypass {
            get {
                return ResourceManager.GetString("WithBypass", resourceCulture);
            }
        }
    }
}
