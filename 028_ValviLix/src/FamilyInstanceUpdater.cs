/*
 * Revit dynamic updater that App registers with a trigger on any change to family instances; Revit
 * runs it within each transaction that makes such a change. Execute walks the added ids and then
 * the modified ids, and narrows each to family instances in the duct accessory category; deleted
 * ids are only iterated. An exception for any one element is written to Trace and ends the whole
 * call, so later ids in that batch are not visited. The constructor builds the updater id once,
 * from the add-in id and a fixed GUID, and keeps it in static fields.
 */
using log4net;
using System;
using System.Linq;
using System.Diagnostics;
using Autodesk.Revit.DB;

namespace ValviLix
{
    public class FamilyInstanceUpdater : IUpdater
    {
        /// <summary>
        /// These fields are static, so the most recently constructed instance sets the ids that
        /// every instance reports.
        /// </summary>
        static AddInId m_appId;
        static UpdaterId m_updaterId;



        static readonly ILog logger = LogManager.GetLogger(typeof(FamilyInstanceUpdater));


        public FamilyInstanceUpdater(AddInId id)
        {
            m_appId = id;
            // The fixed GUID keeps the UpdaterId identical on every startup, so registering and
            // unregistering refer to the same updater.
            m_updaterId = new UpdaterId(m_appId, new Guid("FA00A4EE-DB38-4816-8F1B-20DF24C5C928"));
        }

        public void Execute(UpdaterData uData)
        {
            Document doc = uData.GetDocument();

            if (uData.GetAddedElementIds().Any())
                foreach (ElementId id in uData.GetAddedElementIds())
                {
                    try
                    {
                        FamilyInstance instance = doc.GetElement(id) as FamilyInstance;
                        // A non-FamilyInstance or an element without a category is skipped before
                        // its category is read.
                        if (instance == null || instance.Category == null)
                        {
                            continue;
                        }
                        // Built-in categories have ids equal to BuiltInCategory values, so after
                        // the cast they compare directly. Any other category id yields a value
                        // that simply fails the comparison.
                        BuiltInCategory category = (BuiltInCategory)instance.Category.Id.IntegerValue;
                        if (instance == null || category != BuiltInCategory.OST_DuctAccessory)
                        {
                            continue;
                        }
                    }
                    catch(Exception ex)
                    {
                        Trace.WriteLine(ex.Message);
                        Trace.WriteLine(ex.StackTrace);
                        Trace.Flush();
                        return;
                    }
                }

            if (uData.GetDeletedElementIds().Any())
                foreach (ElementId id in uData.GetDeletedElementIds())
                { }

            if (uData.GetModifiedElementIds().Any())
                foreach(ElementId id in uData.GetModifiedElementIds())
                {
                    try
                    {
                        FamilyInstance instance = doc.GetElement(id) as FamilyInstance;
                        if (instance == null || instance.Category == null)
                        {
                            continue;
                        }
                        BuiltInCategory category = (BuiltInCategory)instance.Category.Id.IntegerValue;
                        Type type = uData.GetType();
                        if (instance == null || category != BuiltInCategory.OST_DuctAccessory)
                        {
                            continue;
                        }
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(ex.Message);
                        Trace.WriteLine(ex.StackTrace);
                        Trace.Flush();
                        return;
                    }
                }
        }


        public string GetAdditionalInformation()
        {
            return "Family Instance updater";
        }


        public ChangePriority GetChangePriority()
        {
            // Annotations is the priority group Revit uses to order this updater relative to other
            // updaters that run in the same transaction.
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
