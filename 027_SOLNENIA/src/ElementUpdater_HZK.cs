/*
 * Keeps a text parameter on pipe curves in step with their system type. When such an element is
 * added, or when the parameter with the registered id changes on it, the updater copies the system
 * type's type comments into its CAx_Trasse_Medium parameter. Revit calls Execute with the ids that
 * matched the triggers set up in App.RegisterUpdater. GetUpdaterId returns the id that
 * registration and unregistration both use.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;

namespace SOLNENIA
{
    public partial class ElementUpdater_HZK : IUpdater
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="id">The AddInId</param>
        public ElementUpdater_HZK(AddInId id)
        {
            m_AddinId = id;
            // Registration, triggers and unregistration all refer to this fixed GUID combined with
            // the add-in id. A different GUID would make this a different updater.
            m_UpdaterId = new UpdaterId(m_AddinId, new Guid("27E439D8-DF12-4D40-9F52-D58BDBE95CB9"));
        }

        private readonly AddInId m_AddinId;
        private readonly UpdaterId m_UpdaterId;

        /// <summary>
        /// Executes the updater.
        /// </summary>
        /// <remarks>
        /// Updates the comments parameter of added elements and of modified elements
        /// whose triggering parameter has changed.
        /// </remarks>
        /// <param name="data"></param>
        public void Execute(UpdaterData data)
        {
            Document doc = data.GetDocument();

            ICollection<ElementId> addedElmtIds = data.GetAddedElementIds();

            if (addedElmtIds.Any())
            {
                // The try surrounds the whole loop, so an exception on one element skips the
                // remaining added elements and is only written to the trace.
                try
                {
                    foreach (ElementId eId in addedElmtIds)
                    {
                        Set_ModelTypeCommentsParam(doc, eId);
                    }
                }
                catch (Exception ex)
                {
                    Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                    Trace.Indent();
                    Trace.WriteLine(ex.StackTrace);
                    Trace.Unindent();
                    Trace.Flush();
                }
            }

            var modified_ids = data.GetModifiedElementIds().ToList();

            if (modified_ids.Any())
            {
                // As with added elements, one exception ends processing of the remaining modified
                // ids.
                try
                {
                    foreach (ElementId eId in modified_ids)
                    {
                        Element ele = data.GetDocument().GetElement(eId);

                        // Only modifications caused by a change of the parameter with this id lead
                        // to an update. This is the same id used in App's trigger.
                        if (data.IsChangeTriggered(eId, Element.GetChangeTypeParameter(new ElementId(-1150468))))
                        {
                            Set_ModelTypeCommentsParam(doc, eId);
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
                }
            }
        }

        /// <summary>
        /// Return additional information.
        /// </summary>
        /// <returns></returns>
        public string GetAdditionalInformation()
        {
            return "ElementUpdater HZK: updates all modified MEPCurves";
        }

        /// <summary>
        /// Determine priority of the updaters.
        /// </summary>
        /// <returns></returns>
        public ChangePriority GetChangePriority()
        {
            return ChangePriority.FreeStandingComponents;
        }

        /// <summary>
        /// Returns the global unique identifier for this updater.
        /// </summary>
        /// <returns></returns>
        public UpdaterId GetUpdaterId()
        {
            return m_UpdaterId;
        }

        /// <summary>
        /// Return the human readable name for this updater.
        /// </summary>
        /// <returns></returns>
        public string GetUpdaterName()
        {
            return "ElementUpdater HZK";
        }

        private void Set_ModelTypeCommentsParam(Document doc, ElementId id)
        {
            // Does nothing unless the element is an MEPCurve whose system has an MEPSystemType, so
            // added fittings and accessories are skipped here. The value is written only when the
            // element has the parameter and it isn't read-only. Example: type comments "HW" write
            // "HW", while null or empty type comments write "X".
            MEPCurve curve = doc.GetElement(id) as MEPCurve;

            if (curve != null)
            {
                MEPSystem system = curve.MEPSystem;
                if (system != null)
                {
                    MEPSystemType type = doc.GetElement(system.GetTypeId()) as MEPSystemType;
                    if (type != null)
                    {
                        string typeComments = type.get_Parameter(BuiltInParameter.ALL_MODEL_TYPE_COMMENTS).AsString();
                        Parameter param = curve.LookupParameter("CAx_Trasse_Medium");
                        if (param != null && !param.IsReadOnly)
                        {
                            if (!String.IsNullOrEmpty(typeComments))
                            {
                                param.Set(typeComments);
                            }
                            else
                                param.Set("X");
                        }
                    }
                }
            }
        }
    }
}
