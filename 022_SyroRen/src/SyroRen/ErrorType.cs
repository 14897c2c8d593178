/*
 * Error codes numbered consecutively from None (0) to InvalidExpression (25). Each member has an
 * explicit value, so reordering or inserting members leaves the existing numbers unchanged.
 */
namespace SyroRen
{
    public enum ErrorType
    {
        /// <summary>
        /// None is zero, which is also the value of an uninitialised ErrorType field.
        /// </summary>
        None = 0,
        AcadException = 1,
        InvalidXmlFile = 2,
        InvalidXPathExpression = 3,
        XmlNodeNotFound = 4,
        NoValidXmlNodeFound = 5,
        ClassDefinitionNotFound = 6,
        ClassDefinitionColumnNotFound = 7,
        BaseTableNotFound = 8,
        FailedToOpenDatabase = 9,
        DatabaseDoesNotExist = 10,
        DatabaseAlreadyOpenedInExclusiveMode = 11,
        FailedToWriteDataInDatabase = 12,
        FailedToGenerateViewData = 13,
        FileNotFound = 14,
        InvalidProjectVersion = 15,
        DrawingsSelectionNotSupported = 16,
        NoRelationshipTypeBetweenClasses = 17,
        ACPRelationshipTypeAlreadyDefined = 18,
        ACPRelationshipTypeDeleted = 19,
        RelationshipAlreadyExists = 20,
        ControlValveAlreadyOwnsAGraphicalActuator = 21,
        ExternalReferenceWithSpecifiedNameAlreadyDefined = 22,
        TagAlreadyInUse = 23,
        TagValueNotAcceptableForPipeLineGroup = 24,
        InvalidExpression = 25
    }
}
