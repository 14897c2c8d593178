/*
 * Updater that Revit runs after a transaction touches elements matching its trigger. For added and
 * modified ids it loads each element as a FamilyInstance and passes over anything without a
 * category or outside the duct accessory category. Deleted ids are looped over with an empty body.
 * An exception while handling one id is written to Trace and ends the whole Execute call, so the
 * remaining ids of that call are not visited.
 */
using System;
using System.Diagnostics;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
namespace Transitions
{
    public class FamilyInstanceUpdater : IUpdater
    {
        /// <summary>
        /// Both ids are static, so each new instance overwrites them for every instance, and
        /// GetUpdaterId returns whatever the last constructor set.
        /// </summary>
        static AddInId m_appId;
        static UpdaterId m_updaterId;
        public FamilyInstanceUpdater(AddInId id)
        {
            m_appId = id;
            // The updater id joins the add-in's id with a fixed GUID; registration, triggers and
            // unregistration must all use this same id.
            m_updaterId = new UpdaterId(m_appId, new Guid("FA00A4EE-DB38-4816-8F1B-20DF24C5C928"));
        }
        public void Execute(UpdaterData uData)
        {
            Document doc = uData.GetDocument();
            if (uData.GetAddedElementIds().Any())
            {
                foreach (ElementId addedId in uData.GetAddedElementIds())
                {
                    try
                    {
                        FamilyInstance element = doc.GetElement(addedId) as FamilyInstance;
                        if (element == null || element.Category == null) { continue; }
                        // Custom categories have ids that match no BuiltInCategory member; the
                        // cast still succeeds and such elements simply fail the duct accessory
                        // test.
                        BuiltInCategory buildIn = (BuiltInCategory)element.Category.Id.IntegerValue;
                        if (element == null || buildIn != BuiltInCategory.OST_DuctAccessory) { continue; }
                    }
                    catch (Exception e)
                    {
                        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
                        Trace.Indent();
                        Trace.WriteLine(e.StackTrace);
                        Trace.Unindent();
                        Trace.Flush();
                        return;
                    }
                }
            }
            if (uData.GetDeletedElementIds().Any())
            {
                // Deleted elements can no longer be fetched from the document, so only their ids
                // are available here.
                foreach (ElementId deletedId in uData.GetDeletedElementIds()) { }
            }
            if (uData.GetModifiedElementIds().Any())
            {
                foreach (ElementId modifiedId in uData.GetModifiedElementIds())
                {
                    try
                    {
                        FamilyInstance element = doc.GetElement(modifiedId) as FamilyInstance;
                        if (element == null || element.Category == null) { continue; }
                        BuiltInCategory buildIn = (BuiltInCategory)element.Category.Id.IntegerValue;
                        if (element == null || buildIn != BuiltInCategory.OST_DuctAccessory) { continue; }
                    }
                    catch (Exception e)
                    {
                        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
                        Trace.Indent();
                        Trace.WriteLine(e.StackTrace);
                        Trace.Unindent();
                        Trace.Flush();
                        return;
                    }
                }
            }
        }
        public string GetAdditionalInformation()
        {
            return "Family Instance updater";
        }
        public ChangePriority GetChangePriority()
        {
            // The priority tells Revit where this updater runs among other updaters in the same
            // transaction.
            return ChangePriority.Annotations;
        }
        public UpdaterId GetUpdaterId()
        {
            return m_updaterId;
        }
        public string GetUpdaterName()
        {
            return "Transitions Updater";
        }
    }
}
