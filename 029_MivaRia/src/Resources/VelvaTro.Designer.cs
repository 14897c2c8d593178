namespace MivaRia.Resources {
    using System;
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0")]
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
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("MivaRia.Resources.VelvaTro", typeof(VelvaTro).Assembly);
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
        internal static string AddChannel {
            get {
                return ResourceManager.GetString("AddChannel", resourceCulture);
            }
        }
        internal static string AirAbbrev {
            get {
                return ResourceManager.GetString("AirAbbrev", resourceCulture);
            }
        }
        internal static string autoUpdate {
            get {
                return ResourceManager.GetString("autoUpdate", resourceCulture);
            }
        }
        internal static string between2Levels {
            get {
                return ResourceManager.GetString("between2Levels", resourceCulture);
            }
        }
        internal static string BlockOutHLS {
            get {
                return ResourceManager.GetString("BlockOutHLS", resourceCulture);
            }
        }
        internal static string buttonCancel {
            get {
                return ResourceManager.GetString("buttonCancel", resourceCulture);
            }
        }
        internal static string ChannelHasToBeRound {
            get {
                return ResourceManager.GetString("ChannelHasToBeRound", resourceCulture);
            }
        }
        internal static string channelOptions {
            get {
                return ResourceManager.GetString("channelOptions", resourceCulture);
            }
        }
        internal static string commonOpening {
            get {
                return ResourceManager.GetString("commonOpening", resourceCulture);
            }
        }
        internal static string Configuration {
            get {
                return ResourceManager.GetString("Configuration", resourceCulture);
            }
        }
        internal static string Configuration_centimeter {
            get {
                return ResourceManager.GetString("Configuration_centimeter", resourceCulture);
            }
        }
        internal static string Configuration_meter {
            get {
                return ResourceManager.GetString("Configuration_meter", resourceCulture);
            }
        }
        internal static string Configuration_millimeter {
            get {
                return ResourceManager.GetString("Configuration_millimeter", resourceCulture);
            }
        }
        internal static string CreateOpening {
            get {
                return ResourceManager.GetString("CreateOpening", resourceCulture);
            }
        }
        internal static string CreateOpeningAligned {
            get {
                return ResourceManager.GetString("CreateOpeningAligned", resourceCulture);
            }
        }
        internal static string dwgGroundPlan {
            get {
                return ResourceManager.GetString("dwgGroundPlan", resourceCulture);
            }
        }
        internal static string dwgLinkedWall {
            get {
                return ResourceManager.GetString("dwgLinkedWall", resourceCulture);
            }
        }
        internal static string ElAbbrev {
            get {
                return ResourceManager.GetString("ElAbbrev", resourceCulture);
            }
        }
        internal static string ElevationOffset {
            get {
                return ResourceManager.GetString("ElevationOffset", resourceCulture);
            }
        }
        internal static string Error {
            get {
                return ResourceManager.GetString("Error", resourceCulture);
            }
        }
        internal static string exRevitWall {
            get {
                return ResourceManager.GetString("exRevitWall", resourceCulture);
            }
        }
        internal static string Family {
            get {
                return ResourceManager.GetString("Family", resourceCulture);
            }
        }
        internal static string GaugeOffset {
            get {
                return ResourceManager.GetString("GaugeOffset", resourceCulture);
            }
        }
        internal static string groundPlanWall {
            get {
                return ResourceManager.GetString("groundPlanWall", resourceCulture);
            }
        }
        internal static string Height {
            get {
                return ResourceManager.GetString("Height", resourceCulture);
            }
        }
        internal static string hlsOpening {
            get {
                return ResourceManager.GetString("hlsOpening", resourceCulture);
            }
        }
        internal static string levelAndHeight {
            get {
                return ResourceManager.GetString("levelAndHeight", resourceCulture);
            }
        }
        internal static string manualNotFound {
            get {
                return ResourceManager.GetString("manualNotFound", resourceCulture);
            }
        }
        internal static string NoIntersectionFound {
            get {
                return ResourceManager.GetString("NoIntersectionFound", resourceCulture);
            }
        }
        internal static string NoWallSelected {
            get {
                return ResourceManager.GetString("NoWallSelected", resourceCulture);
            }
        }
        internal static string opening_common {
            get {
                return ResourceManager.GetString("opening_common", resourceCulture);
            }
        }
        internal static string opening_DD {
            get {
                return ResourceManager.GetString("opening_DD", resourceCulture);
            }
        }
        internal static string opening_WD {
            get {
                return ResourceManager.GetString("opening_WD", resourceCulture);
            }
        }
        internal static string openingFamily {
            get {
                return ResourceManager.GetString("openingFamily", resourceCulture);
            }
        }
        internal static string openingFamilyArc {
            get {
                return ResourceManager.GetString("openingFamilyArc", resourceCulture);
            }
        }
        internal static string openingOffsetHeight_WD {
            get {
                return ResourceManager.GetString("openingOffsetHeight_WD", resourceCulture);
            }
        }
        internal static string openingOffsetLenght {
            get {
                return ResourceManager.GetString("openingOffsetLenght", resourceCulture);
            }
        }
        internal static string openingOffsetWidth_WD {
            get {
                return ResourceManager.GetString("openingOffsetWidth_WD", resourceCulture);
            }
        }
        internal static string OpeningSetup {
            get {
                return ResourceManager.GetString("OpeningSetup", resourceCulture);
            }
        }
        internal static string openingsInWallsAndSlabs {
            get {
                return ResourceManager.GetString("openingsInWallsAndSlabs", resourceCulture);
            }
        }
        internal static string openingType {
            get {
                return ResourceManager.GetString("openingType", resourceCulture);
            }
        }
        internal static string Options {
            get {
                return ResourceManager.GetString("Options", resourceCulture);
            }
        }
        internal static string RemoveChannel {
            get {
                return ResourceManager.GetString("RemoveChannel", resourceCulture);
            }
        }
        internal static string revitOpening {
            get {
                return ResourceManager.GetString("revitOpening", resourceCulture);
            }
        }
        internal static string RevitTools {
            get {
                return ResourceManager.GetString("RevitTools", resourceCulture);
            }
        }
        internal static string revitWallCeiling {
            get {
                return ResourceManager.GetString("revitWallCeiling", resourceCulture);
            }
        }
        internal static string revitWallCeilingExternal {
            get {
                return ResourceManager.GetString("revitWallCeilingExternal", resourceCulture);
            }
        }
        internal static string RibbonConfiguration {
            get {
                return ResourceManager.GetString("RibbonConfiguration", resourceCulture);
            }
        }
        internal static string RibbonOptions {
            get {
                return ResourceManager.GetString("RibbonOptions", resourceCulture);
            }
        }
        internal static string RibbonTabName {
            get {
                return ResourceManager.GetString("RibbonTabName", resourceCulture);
            }
        }
        internal static string SelectChanellAligned {
            get {
                return ResourceManager.GetString("SelectChanellAligned", resourceCulture);
            }
        }
        internal static string SelectChannels {
            get {
                return ResourceManager.GetString("SelectChannels", resourceCulture);
            }
        }
        internal static string SelectDistPoint {
            get {
                return ResourceManager.GetString("SelectDistPoint", resourceCulture);
            }
        }
        internal static string SelectEndPoint {
            get {
                return ResourceManager.GetString("SelectEndPoint", resourceCulture);
            }
        }
        internal static string SelectFirstParallelElement {
            get {
                return ResourceManager.GetString("SelectFirstParallelElement", resourceCulture);
            }
        }
        internal static string SelectOneRoundChannel {
            get {
                return ResourceManager.GetString("SelectOneRoundChannel", resourceCulture);
            }
        }
        internal static string SelectOpenings {
            get {
                return ResourceManager.GetString("SelectOpenings", resourceCulture);
            }
        }
        internal static string SelectParallelWallsOrSlabs {
            get {
                return ResourceManager.GetString("SelectParallelWallsOrSlabs", resourceCulture);
            }
        }
        internal static string SelectSecondParallelElement {
            get {
                return ResourceManager.GetString("SelectSecondParallelElement", resourceCulture);
            }
        }
        internal static string SelectStartPoint {
            get {
                return ResourceManager.GetString("SelectStartPoint", resourceCulture);
            }
        }
        internal static string SelectWallCeilingAndFloorFace {
            get {
                return ResourceManager.GetString("SelectWallCeilingAndFloorFace", resourceCulture);
            }
        }
        internal static string setOpeningHeight {
            get {
                return ResourceManager.GetString("setOpeningHeight", resourceCulture);
            }
        }
        internal static string Settings {
            get {
                return ResourceManager.GetString("Settings", resourceCulture);
            }
        }
        internal static string startLevel {
            get {
                return ResourceManager.GetString("startLevel", resourceCulture);
            }
        }
        internal static string stopLevel {
            get {
                return ResourceManager.GetString("stopLevel", resourceCulture);
            }
        }
        internal static string TermsOfUse {
            get {
                return ResourceManager.GetString("TermsOfUse", resourceCulture);
            }
        }
        internal static string threePointsWall {
            get {
                return ResourceManager.GetString("threePointsWall", resourceCulture);
            }
        }
        internal static string TooltipAddChannel {
            get {
                return ResourceManager.GetString("TooltipAddChannel", resourceCulture);
            }
        }
        internal static string TooltipChannelAlignedOpenings {
            get {
                return ResourceManager.GetString("TooltipChannelAlignedOpenings", resourceCulture);
            }
        }
        internal static string TooltipConfigureOpenings {
            get {
                return ResourceManager.GetString("TooltipConfigureOpenings", resourceCulture);
            }
        }
        internal static string TooltipProjectAlignedOpenings {
            get {
                return ResourceManager.GetString("TooltipProjectAlignedOpenings", resourceCulture);
            }
        }
        internal static string TooltipRemoveChannel {
            get {
                return ResourceManager.GetString("TooltipRemoveChannel", resourceCulture);
            }
        }
        internal static string twoElementsWall {
            get {
                return ResourceManager.GetString("twoElementsWall", resourceCulture);
            }
        }
        internal static string Type {
            get {
                return ResourceManager.GetString("Type", resourceCulture);
            }
        }
        internal static string typeOfOpening {
            get {
                return ResourceManager.GetString("typeOfOpening", resourceCulture);
            }
        }
        internal static string updateParameter {
            get {
                return ResourceManager.GetString("updateParameter", resourceCulture);
            }
        }
        internal static string wallRefType {
            get {
                return ResourceManager.GetString("wallRefType", resourceCulture);
            }
        }
    }
}
