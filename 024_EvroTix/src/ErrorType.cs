/*
 * Lists named error codes covering XML parsing, class definitions, database access, files,
 * relationships, tags and expressions.
 */
namespace EvroTix
{
    //
    // error codes
    //
    public enum ErrorType
    {
        /// <summary>
        /// None is first, so its value is 0 and it is the default of any unset ErrorType. The other
        /// members count up by position, so inserting or reordering members changes their numeric
        /// values.
        /// </summary>
        None,
        AcadException,
        InvalidXmlFile,
        InvalidXPathExpression,
        XmlNodeNotFound,
        NoValidXmlNodeFound,
        ClassDefinitionNotFound,
        ClassDefinitionColumnNotFound,
        BaseTableNotFound,
        FailedToOpenDatabase,
        DatabaseDoesNotExist,
        DatabaseAlreadyOpenedInExclusiveMode,
        FailedToWriteDataInDatabase,
        FailedToGenerateViewData,
        FileNotFound,
        InvalidProjectVersion,
        DrawingsSelectionNotSupported,
        NoRelationshipTypeBetweenClasses,
        ACPRelationshipTypeAlreadyDefined,
        ACPRelationshipTypeDeleted,
        RelationshipAlreadyExists,
        ControlValveAlreadyOwnsAGraphicalActuator,
        ExternalReferenceWithSpecifiedNameAlreadyDefined,
        TagAlreadyInUse,
        TagValueNotAcceptableForPipeLineGroup,
        InvalidExpression
    }
}
