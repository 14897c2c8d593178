/*
 * Lets the user pick openings and then channels, links every picked channel to every picked
 * opening, and recalculates the openings, all in one undoable transaction group. Run reads the
 * document's project identifier GUID, which selects the per-channel opening lists in
 * App.IdReference that ConnectChannelsToOpening reads. ConnectChannelsToOpening runs once per
 * opening before App.RecalcOpening. When another opening on the same channel is parallel and
 * coplanar with the picked one, the channel is taken off that other opening, which is deleted if
 * DelFromElementIdList then returns an empty list.
 */
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using MathNet.Spatial.Euclidean;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;


namespace MivaRia
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)]
    public class AddChannel : IExternalCommand
    {
        private const double _precision = 1E-06;
        private const double _meters_in_feet = 0.3048;
        private const double _mm_in_feet = 304.8;

        static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(AddChannel));

        public static UIApplication Uiapp { get; private set; }
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // Without a valid licence the command ends as Cancelled before touching the document.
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
            Guid projectIdentifier_Guid = Guid.Empty;
            // Fills projectIdentifier_Guid from the document; it selects which set of
            // channel-to-opening lists in App.IdReference is used below.
            DalroMex.NamedGuidStorage.Get(doc, prnamespace, out projectIdentifier_Guid, true);

            log4net.Config.XmlConfigurator.Configure(new System.IO.FileInfo(App.LogConfigFilePath));

            try
            {

                // select opening(s)
                OpeningSelectionFilter openingSelFilter = new OpeningSelectionFilter(doc, "CAx_KZ", "AUSSP");

                List<ElementId> opIds = new List<ElementId>();
                // Both picks happen before any transaction starts, so pressing Esc during either
                // one throws OperationCanceledException and ends the command with the document
                // unchanged.
                foreach (Reference r in uidoc.Selection.PickObjects(ObjectType.Element, openingSelFilter, MivaRia.Resources.VelvaTro.SelectOpenings))
                    opIds.Add(r.ElementId);

                // select channel(s)
                ChannelSelectionFilter ChannelSelFilter = new ChannelSelectionFilter(doc);

                List<ElementId> channelIds = new List<ElementId>();
                foreach (Reference r in uidoc.Selection.PickObjects(ObjectType.Element, ChannelSelFilter, MivaRia.Resources.VelvaTro.SelectChannels))
                    channelIds.Add(r.ElementId);

                // The group is assimilated so the whole edit shows as one undo step; if an
                // exception leaves the using blocks before Commit and Assimilate, disposing them
                // rolls back every change.
                using (TransactionGroup transGroup1 = new TransactionGroup(doc))
                {
                    transGroup1.Start("add Channels to Opening");

                    using (Transaction transRecalcOpening = new Transaction(doc, "Recalc Opening"))
                    {
                        transRecalcOpening.Start();

                        foreach (ElementId opId in opIds)
                            ConnectChannelsToOpening(doc, opId, channelIds, projectIdentifier_Guid);

                        App.RecalcOpening(doc, opIds, null);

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

                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                // Errors other than cancelling are traced with time and stack trace, and the
                // command reports Cancelled rather than Failed.
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }

        /// <summary>
        /// find and connect channels to openings
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="opId"></param>
        /// <param name="chIds"></param>
        /// <returns></returns>
        private static bool ConnectChannelsToOpening(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.ElementId opId, List<ElementId> chIds, Guid projectIdentifier_Guid)
        {
            try
            {
                FamilyInstance opFamInst = doc.GetElement(opId) as FamilyInstance;
                if (opFamInst != null)
                {
                    // Position and direction of the picked opening are taken here; they define the
                    // reference plane and stay valid after opFamInst is reused below for the other
                    // openings.
                    Point3D opPoint = new Point3D(((opFamInst.Location as LocationPoint).Point.X), (opFamInst.Location as LocationPoint).Point.Y, (opFamInst.Location as LocationPoint).Point.Z);
                    UnitVector3D opDir = OpeningUtil.GetOpeningDirection(doc, opFamInst);
                    LocationPoint opLoc = opFamInst.Location as LocationPoint;

                    // add to channel/s
                    OpeningUtil.AddToElementIdList(doc, opFamInst, chIds, projectIdentifier_Guid);


                    foreach (ElementId channelId in chIds)
                    {
                        Element channelElement = doc.GetElement(channelId);
                        if (channelElement != null)
                        {

                            // Iterates a copy made by ToList, so changes made to the channel's
                            // list by calls inside the loop do not break the enumeration; the
                            // picked opening itself is skipped.
                            foreach (OpeningIdReference otherOpeningIdRef in App.IdReference[projectIdentifier_Guid][channelId.IntegerValue].ToList())
                            {
                                if (otherOpeningIdRef.OpeningId == opId.IntegerValue) continue;
                                ElementId otherOpeningId = new ElementId(otherOpeningIdRef.OpeningId);
                                opFamInst = doc.GetElement(otherOpeningId) as FamilyInstance;
                                if (opFamInst != null)
                                {
                                    UnitVector3D channelDir = OpeningUtil.GetOpeningDirection(opFamInst, channelElement);
                                    Point3D channelPoint = new Point3D(((opFamInst.Location as LocationPoint).Point.X), (opFamInst.Location as LocationPoint).Point.Y, (opFamInst.Location as LocationPoint).Point.Z);

                                    MathNet.Spatial.Euclidean.Plane opPlane = new MathNet.Spatial.Euclidean.Plane(opDir, opPoint);

                                    // Only openings whose direction matches the picked one, facing
                                    // the same or the opposite way within 1e-05, are considered;
                                    // for example (1,0,0) against (-1,0,0) passes, while (0,1,0)
                                    // is skipped.
                                    if ((false == opDir.Equals(channelDir, 1e-05)) &&
                                         (false == opDir.Negate().Equals(channelDir, 1e-05)))
                                        continue;

                                    // Coplanar check in Revit's internal feet: with the plane
                                    // through (10,0,0) and normal (1,0,0), an opening at (10,5,3)
                                    // is 0 away and loses the channel, one at (12,5,3) is 2 away
                                    // and is kept.
                                    if (opPlane.AbsoluteDistanceTo(channelPoint) < 1e-05)
                                    {
                                        // If the other opening has no channels left after this one
                                        // is removed, it is deleted.
                                        if (OpeningUtil.DelFromElementIdList(opFamInst, new List<ElementId>() { channelId }, projectIdentifier_Guid).Count == 0)
                                            doc.Delete(opFamInst.Id);
                                    }
                                }
                            }


                        }
                    }




                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                // Rethrown after tracing so Run's handler ends the command and the open
                // transaction is rolled back.
                throw;
            }

            return true;
        }
    }
}
