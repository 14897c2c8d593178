/*
 * Provides two selection filters for interactive picking and a command that removes every energy
 * analysis detail model from the active document. WallSelectionFilter admits walls, while
 * ChannelSelectionFilter admits ducts, pipes, cable trays and two further categories matched by
 * their display names. Neither filter accepts picks of faces. DeleteEnergyAnalysisDetailModel
 * checks the license and then calls Run. Run collects the model ids, deletes them inside one
 * transaction and reports how many models were examined and how many elements were removed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Mechanical;
using System.Windows;
using System.Windows.Controls;

using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.ApplicationServices;

using Autodesk.Revit.DB.Electrical;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Shapes;

using Dapper;
using Autodesk.Revit.DB.Events;
using Line = Autodesk.Revit.DB.Line;

using Autodesk.Revit.UI.Events;
using System.Diagnostics;
using VelvaTro_Utils;

namespace DalroMex
{
    public class WallSelectionFilter : Autodesk.Revit.UI.Selection.ISelectionFilter
    {
        Document doc;


        // Constructor
        public WallSelectionFilter(Document document) { doc = document; }

        // Always allow the user to select If the element is a Wall
        public bool AllowElement(Element elem)
        {
            // This is a pure type test: no category or wall type is checked, so every Wall
            // instance passes.
            if (elem is Wall)
                return (true);
            else
                return (false);
        }

        // Allow any reference that is not a face
        public bool AllowReference(Reference refer, XYZ pos)
        {
            // Checks the kind of geometry the reference points to, so references to surfaces
            // (faces) are refused.
            if (refer.ElementReferenceType != ElementReferenceType.REFERENCE_TYPE_SURFACE)
                return (true);
            else
                return (false);
        }
    }

    public class ChannelSelectionFilter : Autodesk.Revit.UI.Selection.ISelectionFilter
    {
        Document doc;


        // Constructor
        public ChannelSelectionFilter(Document document) { doc = document; }

        // Allow ducts, pipes, cable trays and duct accessories or fittings
        public bool AllowElement(Element elem)
        {
            if (elem is Duct)
                return (true);
            if (elem is Pipe)
                return (true);
            if (elem is CableTray)
                return (true);
            // Matched against the category's display name, so only these exact German names pass;
            // the same categories under another UI language would not.
            if (elem.Category.Name.ToString() == "Luftkanalzubehör" || elem.Category.Name.ToString() == "Luftkanalformteile")
                return (true);
            return (false);
        }

        // References are never allowed
        public bool AllowReference(Reference refer, XYZ pos)
        {
            // With every reference refused, this filter can only be used when picking whole
            // elements, not faces, edges or points.
            return (false);
        }
    }

    ///<summary>
    ///  Delete EnergyAnalysisDetailModel elements.
    ///</summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class DeleteEnergyAnalysisDetailModel : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            if (!Manager.Instance.IsValidLicense(true))
            {
                Util.InfoMsg(Resources.VelvaTro.License, Resources.VelvaTro.LicenseInstructions);
                return Result.Cancelled;
            }

            // Run is reached only after a valid license; an invalid one returns Cancelled with an
            // info message.
            return Run(commandData);
        }

        /// <summary>
        /// The command after the licence check.
        /// </summary>
        internal Result Run(ExternalCommandData commandData)
        {
            log.Debug("Start logging ConfigDialog");
            Document doc = commandData.Application.ActiveUIDocument.Document;
            Data data1 = new Data();
            List<Element> elementB = new List<Element>();

            using (FilteredElementCollector collector = new FilteredElementCollector(doc))
            {
                // Only instances are collected, and their ids are gathered before the transaction
                // opens, so deleting does not disturb the collection being looped over.
                ICollection<ElementId> elementsToDelete = collector.OfClass(typeof(EnergyAnalysisDetailModel))
              .WhereElementIsNotElementType()
              .ToElementIds();

                // Di@gnoseausgabe
                int count = elementsToDelete.Count();
                // Counts every id Delete reports, dependent elements included, so it can exceed
                // count; for example, two models each removing five elements give count 2 and
                // deleted 10.
                int deleted = 0;
                using (Transaction transaction = new Transaction(doc))
                {
                    // All deletions share one transaction, so they are committed together and
                    // undone as a single step.
                    transaction.Start("setParameterValue");
                    foreach (ElementId elementi in elementsToDelete)
                    {
                        // A Revit ArgumentException on one id is logged and the loop moves on to
                        // the next id; other exception types leave the loop.
                        try
                        {
                            Element element = doc.GetElement(elementi);
                            ICollection<ElementId> deletedIds = doc.Delete(elementi);
                            deleted += deletedIds.Count;
                        }
                        catch (Autodesk.Revit.Exceptions.ArgumentException ex)
                        {
                            log.Error("Error: ", ex);
                        }
                    }
                    transaction.Commit();
                }
                // Reports both totals so the user can see how many elements went beyond the models
                // themselves.
                Util.InfoMsg(string.Format(
                  "{0} energy analysis model{1} examined, {2} element{3} in total were deleted.",
                  count, Util.PluralSuffix(count), deleted, Util.PluralSuffix(deleted)));
                return Result.Succeeded;
            }
        }

        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(DeleteEnergyAnalysisDetailModel));
    }

}
