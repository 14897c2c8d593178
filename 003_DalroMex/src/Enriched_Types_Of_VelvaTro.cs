using System;

namespace DalroMex
{
    #region Enum "DatabaseLanguage"
    /// <summary>public enum DatabaseLanguage : int</summary>
    public enum DatabaseLanguage : int
    {
        /// <summary>Value 0: English</summary>
        English = 0,
        /// <summary>Value 1: RevitLanguage</summary>
        RevitLanguage = 1,
    }
    #endregion

    #region Enum "ErrorType"
    /// <summary>public enum ErrorType : int</summary>
    public enum ErrorType : int
    {
        /// <summary>Value 0: None</summary>
        None = 0,
        /// <summary>Value 1: AcadException</summary>
        AcadException = 1,
        /// <summary>Value 2: InvalidXmlFile</summary>
        InvalidXmlFile = 2,
        /// <summary>Value 3: InvalidXPathExpression</summary>
        InvalidXPathExpression = 3,
        /// <summary>Value 4: XmlNodeNotFound</summary>
        XmlNodeNotFound = 4,
        /// <summary>Value 5: NoValidXmlNodeFound</summary>
        NoValidXmlNodeFound = 5,
        /// <summary>Value 6: ClassDefinitionNotFound</summary>
        ClassDefinitionNotFound = 6,
        /// <summary>Value 7: ClassDefinitionColumnNotFound</summary>
        ClassDefinitionColumnNotFound = 7,
        /// <summary>Value 8: BaseTableNotFound</summary>
        BaseTableNotFound = 8,
        /// <summary>Value 9: FailedToOpenDatabase</summary>
        FailedToOpenDatabase = 9,
        /// <summary>Value 10: DatabaseDoesNotExist</summary>
        DatabaseDoesNotExist = 10,
        /// <summary>Value 11: DatabaseAlreadyOpenedInExclusiveMode</summary>
        DatabaseAlreadyOpenedInExclusiveMode = 11,
        /// <summary>Value 12: FailedToWriteDataInDatabase</summary>
        FailedToWriteDataInDatabase = 12,
        /// <summary>Value 13: FailedToGenerateViewData</summary>
        FailedToGenerateViewData = 13,
        /// <summary>Value 14: FileNotFound</summary>
        FileNotFound = 14,
        /// <summary>Value 15: InvalidProjectVersion</summary>
        InvalidProjectVersion = 15,
        /// <summary>Value 16: DrawingsSelectionNotSupported</summary>
        DrawingsSelectionNotSupported = 16,
        /// <summary>Value 17: NoRelationshipTypeBetweenClasses</summary>
        NoRelationshipTypeBetweenClasses = 17,
        /// <summary>Value 18: ACPRelationshipTypeAlreadyDefined</summary>
        ACPRelationshipTypeAlreadyDefined = 18,
        /// <summary>Value 19: ACPRelationshipTypeDeleted</summary>
        ACPRelationshipTypeDeleted = 19,
        /// <summary>Value 20: RelationshipAlreadyExists</summary>
        RelationshipAlreadyExists = 20,
        /// <summary>Value 21: ControlValveAlreadyOwnsAGraphicalActuator</summary>
        ControlValveAlreadyOwnsAGraphicalActuator = 21,
        /// <summary>Value 22: ExternalReferenceWithSpecifiedNameAlreadyDefined</summary>
        ExternalReferenceWithSpecifiedNameAlreadyDefined = 22,
        /// <summary>Value 23: TagAlreadyInUse</summary>
        TagAlreadyInUse = 23,
        /// <summary>Value 24: TagValueNotAcceptableForPipeLineGroup</summary>
        TagValueNotAcceptableForPipeLineGroup = 24,
        /// <summary>Value 25: InvalidExpression</summary>
        InvalidExpression = 25,
    }
    #endregion

    #region Enum "LocationType"
    /// <summary>public enum LocationType : int</summary>
    public enum LocationType : int
    {
        /// <summary>Value 0: General</summary>
        General = 0,
        /// <summary>Value 1: Project</summary>
        Project = 1,
        /// <summary>Value 2: Custom</summary>
        Custom = 2,
    }
    #endregion

    #region Enum "ReportDesigner"
    /// <summary>public enum ReportDesigner : int</summary>
    public enum ReportDesigner : int
    {
        /// <summary>Value 0: Normal</summary>
        Normal = 0,
        /// <summary>Value 1: WithRibbon</summary>
        WithRibbon = 1,
    }
    #endregion
}

namespace System.Data.SQLite
{
    #region Enum "ColType"
    /// <summary>public enum ColType : int</summary>
    public enum ColType : int
    {
        /// <summary>Value 0: TEXT</summary>
        TEXT = 0,
        /// <summary>Value 1: DATETIME</summary>
        DATETIME = 1,
        /// <summary>Value 2: INTEGER</summary>
        INTEGER = 2,
        /// <summary>Value 3: INT</summary>
        INT = 3,
        /// <summary>Value 4: DECIMAL</summary>
        DECIMAL = 4,
        /// <summary>Value 5: DOUBLE</summary>
        DOUBLE = 5,
        /// <summary>Value 6: BOOL</summary>
        BOOL = 6,
        /// <summary>Value 7: BLOB</summary>
        BLOB = 7,
    }
    #endregion
}
