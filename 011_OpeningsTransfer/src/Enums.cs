using Autodesk.Revit.DB;

namespace OpeningsTransfer
{
    /// <summary>
    /// What the RequestHandler is asked to do next; the windows send these through Request.
    /// </summary>
    public enum RequestId
    {
        None,
        ExportElementsToDatabase,
        ExportElement,
        ImportElementsFromDatabase,
        ImportElement,
        AdjustComments,
        AdjustComment,
        GetDataValues,
        SyncWithDB,
        AddSelectionChangedEvent,
        RemoveSelectionChangedEvent,
        FormClosedEvent,
        HighlightExportedElements,
        HighlightImportedElements,
        ModifyReadElements,
        ModifyWriteElements,
        WriteComments,
        HighlightExtDb,
        HighlightRvtDb
    }

    /// <summary>
    /// One step of a chained request; returns true while there is more to do.
    /// </summary>
    public delegate bool RequestHandlerFunction(Document doc, ExchangeRequest xrequest);

    /// <summary>
    /// State of a grid row: compared with the database, or set by the user's choice.
    /// Undefined is the value of a row that no comparison has marked.
    /// </summary>
    public enum DataRowType
    {
        Undefined,
        Default,
        Unchanged,
        Updated,
        UpdatedExt,
        New,
        Removed
    }

    /// <summary>
    /// Ordinal of the id column of CAx_Openings that links a row to this model:
    /// 1 ExportedUniqueId (the export side), 2 ImportedUniqueId (the import side).
    /// </summary>
    public enum TransferIndex
    {
        Undefined = -1,
        ExportIdx = 1,
        ImportIdx = 2
    }

    /// <summary>
    /// Database column names used by name in the windows.
    /// </summary>
    public enum DbParamName
    {
        Par_Ebene_B,
        Par_Ebene_H,
        Par_Ebene_O,
        Par_Architekt_Kommentar,
        Par_Architekt_WWW_Verweis,
        Par_Tragwerk_Kommentar,
        Par_Tragwerk_WWW_Verweis,
        Par_Gebäudetechnik_Kommentar,
        Par_Gebäudetechnik_WWW_Verweis
    }

    /// <summary>
    /// DataItem members and CAx_Openings columns of the same name.
    /// </summary>
    public enum OpeningMemberName
    {
        RowType,
        ID_Number,
        ImportedUniqueId,
        LastRead,
        Deleted
    }
}
