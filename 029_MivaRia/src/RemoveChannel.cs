/*
 * Lets the user pick openings and channels, removes the picked channels from each picked opening's
 * channel list, then recalculates the openings, all in one transaction inside an assimilated
 * group. Run stores the project identifier GUID in a static field, the key the OpeningUtil calls
 * receive. Only ids that resolve to family instances are passed to App.RecalcOpening. A second
 * helper removes channels from one opening and deletes it in its own transaction when no channel
 * is left.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB.ExtensibleStorage;
using MathNet.Spatial.Euclidean;
using System;
using System.Collections.Generic;
using System.Diagnostics;


namespace MivaRia
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)]
    public class RemoveChannel : IExternalCommand
    {
        private const double _precision = 1E-06;
        private const double _meters_in_feet = 0.3048;
        private const double _mm_in_feet = 304.8;
        /// <summary>
        /// Static so RemoveChannelsFromOpening can read it; Run overwrites it on each call with the
        /// current document's value.
        /// </summary>
        public static Guid projectIdentifier_Guid;
        static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(RemoveChannel));

        public static UIApplication Uiapp { get; private set; }
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // Without a valid licence nothing is picked or changed.
            if (false == DalroMex.Manager.Instance.IsValidLicense(false))
                return Result.Cancelled;
            return Run(commandData);
        }

        /// <summary>
        /// The command after the licence check.
        /// </summary>
        internal Result Run(ExternalCommandData commandData)
        {
            UIApplication uiApp = commandData.Application;
            Uiapp = uiApp;
            UIDocument uidoc = uiApp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            string prnamespace = "GUID_project_identifier";
            DalroMex.NamedGuidStorage.Get(doc, prnamespace, out projectIdentifier_Guid, true);

            log4net.Config.XmlConfigurator.Configure(new System.IO.FileInfo(App.LogConfigFilePath));

            try
            {

                // select opening(s)
                OpeningSelectionFilter openingSelFilter = new OpeningSelectionFilter(doc, "CAx_KZ", "AUSSP");

                List<ElementId> opIds = new List<ElementId>();
                // Picks happen before any transaction; Esc in either throws
                // OperationCanceledException and ends as Cancelled with the document unchanged.
                foreach (Reference r in uidoc.Selection.PickObjects(ObjectType.Element, openingSelFilter, MivaRia.Resources.VelvaTro.SelectOpenings))
                    opIds.Add(r.ElementId);

                // select channel(s)
                ChannelSelectionFilter ChannelSelFilter = new ChannelSelectionFilter(doc);

                List<ElementId> channelIds = new List<ElementId>();
                foreach (Reference r in uidoc.Selection.PickObjects(ObjectType.Element, ChannelSelFilter, MivaRia.Resources.VelvaTro.SelectChannels))
                    channelIds.Add(r.ElementId);

                // Disposing the transaction or group without Commit or Assimilate, as happens when
                // an exception escapes, rolls back all removals.
                using (TransactionGroup transGroup1 = new TransactionGroup(doc))
                {
                    transGroup1.Start("remove Channels from Opening");

                    using (Transaction transRecalcOpening = new Transaction(doc, "Recalc Opening"))
                    {
                        transRecalcOpening.Start();

                        List<ElementId> remainingOpeningIds = new List<ElementId>();

                        foreach (ElementId opId in opIds)
                        {
                            FamilyInstance opFamInst = doc.GetElement(opId) as FamilyInstance;
                            OpeningUtil.DelFromElementIdList(opFamInst, channelIds, projectIdentifier_Guid);
                            // Only ids that resolve to family instances are recalculated; for
                            // example, with three picked ids of which one is not a family
                            // instance, two reach RecalcOpening.
                            if (opFamInst != null) remainingOpeningIds.Add(opId);
                        }

                        // Openings are recalculated whatever their remaining channel count; this
                        // path deletes none.
                        App.RecalcOpening(doc, remainingOpeningIds, null);

                        transRecalcOpening.Commit();
                    }
                    transGroup1.Assimilate();
                }
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                return Result.Cancelled;
            }
            catch (Exception ex)
            {

                // Other errors are traced and reported as a failure.
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
                return Result.Failed;
            }

            return Result.Succeeded;
        }


        /// <summary>
        /// find opening and remove the channel list
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="opId"></param>
        /// <param name="chIds"></param>
        /// <returns></returns>
        private static bool RemoveChannelsFromOpening(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.ElementId opId, List<ElementId> chIds)
        {
            try
            {
                FamilyInstance opFamInst = doc.GetElement(opId) as FamilyInstance;
                if (opFamInst != null)
                {
                    // remove from channel/s
                    if (OpeningUtil.DelFromElementIdList(opFamInst, chIds, projectIdentifier_Guid).Count == 0)
                    {
                        // no channel left - remove opening
                        using (Transaction transRecalcOpening = new Transaction(doc, "remove Opening"))
                        {
                            // Starts its own transaction, so it can only be called when no other
                            // transaction is open on doc.
                            transRecalcOpening.Start();
                            doc.Delete(opFamInst.Id);
                            transRecalcOpening.Commit();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are traced and swallowed; the method returns true whether or not anything
                // was removed or deleted.
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }

            return true;
        }
    }
}
