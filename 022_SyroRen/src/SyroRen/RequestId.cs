/*
 * Declares the handler signature for requests against a Revit document, and the request kinds
 * numbered 0 to 14.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;


namespace SyroRen
{
    /// <summary>
    /// Receives the active document and the request, and reports its outcome as a bool.
    /// </summary>
    public delegate bool RequestHandlerFunction (Document doc, ExchangeRequest request);
    public enum RequestId
    {
        None = 0,
        HighlightExportedElements = 1,
        HighlightImportedElements  = 2,
        GetDataValues = 3,
        SetDataValues = 4,
        AddSelectionChangedEvent = 5,
        RemoveSelectionChangedEvent = 6,
        ExportElementsToDatabase = 7,
        ExportElement = 8,
        ImportElementsFromDatabase = 9,
        ImportElement = 10,
        ExportFamilies = 11,
        ShowSelectedElementsEvent=12,
        FormClosedEvent = 13,
        CheckElementsExist = 14
    }
}
