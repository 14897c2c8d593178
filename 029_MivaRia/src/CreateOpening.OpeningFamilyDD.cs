/*
 * Places one opening family instance on a level inside a single transaction and returns it, or
 * null if anything throws. The level and slab height come from the shared Data settings. Offset,
 * size and overhang parameters are set when the family defines them. The instance also gets an
 * extensible-storage entity holding the X/Y opening offsets, and is then linked to the given
 * element ids and the project guid.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using OpeningUtil = MivaRia.OpeningUtil;

namespace MivaRia
{
    public partial class CreateOpening : IExternalCommand
    {
        /// <summary>
        /// Places an opening family instance at the given point and sets its size, height and offsets
        /// </summary>
        /// <param name="uidoc">The active UI document</param>
        /// <param name="elIdlist">Ids of the elements the opening belongs to</param>
        /// <param name="mepTrans"></param>
        /// <param name="floorEl"></param>
        /// <param name="midPoint">Insertion point of the opening</param>
        /// <param name="width">Width of the opening</param>
        /// <param name="height">Depth of the opening</param>
        /// <returns>The created opening, or null on error</returns>
        private static Element CreateOpeningFamilyDD(UIDocument uidoc, IList<ElementId> elIdlist, Transform mepTrans, Solid floorEl, XYZ midPoint, double width, double height)
        {
            Document doc = uidoc.Document;
            List<XYZ> verticesUnscaled = new List<XYZ>();
            FamilyInstance openingFam = null;
            FamilySymbol famSym = null;
            try
            {
                // The levels are looked up from the shared start and stop settings. If a lookup
                // yields null and is later dereferenced, the exception is caught below and the
                // method returns null.
                Level startingLevel = doc.GetElement(Data.StartLevelDD.LevelId) as Level;
                Level stopingLevel = doc.GetElement(Data.StopLevelDD.LevelId) as Level;

                // By default the opening is hosted on the start level and uses the configured
                // opening height as its slab height.
                Level hostLevel = startingLevel;
                double offset = Data.OpeningHeight;

                // Between two levels, the stop level becomes the host and the offset becomes the
                // elevation difference. For example, a start at 0 and a stop at 3.5 give an offset
                // of 3.5, in Revit internal units.
                if (Data.Between2Levels)
                {
                    hostLevel = stopingLevel;
                    offset = stopingLevel.Elevation - startingLevel.Elevation;
                }

                famSym = Data.OpeningsFamilySymbol_DD;

                using (Transaction t1 = new Transaction(doc))
                {
                    t1.Start("create opening");
                    // Revit requires a family symbol to be active before instances of it can be
                    // created.
                    if (!famSym.IsActive)
                    {
                        famSym.Activate();
                    }
                    openingFam = doc.Create.NewFamilyInstance(midPoint, famSym, hostLevel, StructuralType.NonStructural);
                    //get level name or elevation

                    double level1Elev = startingLevel.Elevation;

                    // The offset parameter is tried under its German, English and French names in
                    // that order, and only the first one found is reset to 0.
                    if (openingFam.LookupParameter("Versatz") != null)
                    {
                        openingFam.LookupParameter("Versatz").Set(0);
                    }
                    else if (openingFam.LookupParameter("Offset") != null)
                    {
                        openingFam.LookupParameter("Offset").Set(0);
                    }
                    else if (openingFam.LookupParameter("Décalage") != null)
                    {
                        openingFam.LookupParameter("Décalage").Set(0);
                    }

                    // Width and depth are written as passed, in internal units; a family without
                    // these parameters simply skips them.
                    if (openingFam.LookupParameter("Breite_Obj") != null)
                    {
                        openingFam.LookupParameter("Breite_Obj").Set(width);
                    }

                    if (openingFam.LookupParameter("Tiefe_Obj") != null)
                    {
                        openingFam.LookupParameter("Tiefe_Obj").Set(height);
                    }

                    if (openingFam.LookupParameter("X_Überstand") != null)
                    {
                        openingFam.LookupParameter("X_Überstand").Set(0);
                    }

                    if (openingFam.LookupParameter("Y_Überstand") != null)
                    {
                        openingFam.LookupParameter("Y_Überstand").Set(0);
                    }

                    // The slab height receives the offset chosen above, so it depends on the
                    // Between2Levels setting.
                    if (openingFam.LookupParameter("Deckenhöhe") != null)
                    {
                        openingFam.LookupParameter("Deckenhöhe").Set(offset);
                    }

                    // The X/Y offsets are stored in extensible storage after conversion to the
                    // document's length display units, with that same unit given to Set.
                    Entity entityOffset = new Entity(OpeningOffsetSchemaHelper.GetElementSchema());
                    DisplayUnitType displayUnitType = doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;
                    double openingOffsetSchemaX = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetX_DD, displayUnitType);
                    double openingOffsetSchemaY = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetY_DD, displayUnitType);

                    entityOffset.Set("OpeningOffsetX", openingOffsetSchemaX, displayUnitType);
                    entityOffset.Set("OpeningOffsetY", openingOffsetSchemaY, displayUnitType);
                    openingFam.SetEntity(entityOffset);



                    // Linking and the CAx parameter run inside the open transaction, so the commit
                    // below persists them together with the instance.
                    OpeningUtil.AddToElementIdList(doc, openingFam, elIdlist, projectIdentifier_Guid);
                    SetCAxParameter(doc, openingFam);

                    t1.Commit();
                }
            }
            catch (Exception ex)
            {
                // On any exception the message and stack trace are traced and null is returned; a
                // transaction disposed without Commit is rolled back by Revit.
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
                return null;
            }
            // Returns the newly placed instance only when the transaction committed without error.
            return openingFam;
        }
    }



}
