/*
 * Copies selected family instances so that they sit relative to each chosen target the way they
 * sit relative to a reference element, and runs as a Revit external event handler driven by a form
 * that holds the reference, targets, dependents and option flags. Execute first resolves a level
 * for every dependent of a target, then places each copy through InsertFamilyInstant, which moves
 * the offset into the target's frame, creates the instance, turns and flips it, and copies
 * parameter values across. RetrieveLevelOfNewInstance and GetWorkPlaneOf supply the level, and
 * OverrideParameter writes each parameter. Every model change runs in its own transaction, and
 * results are reported in message boxes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Referenced_Element_Planer.Forms;

namespace Referenced_Element_Planer.ExternalEventHandlers
{
    /// <summary>
    /// Revit calls Execute when the paired external event is raised, which gives a valid API
    /// context for the transactions opened below.
    /// </summary>
    internal class InsertElementHandler : IExternalEventHandler
    {
        /// <summary>
        /// Set by the constructor; the getter is private, so only this handler reads the form's
        /// selections and flags.
        /// </summary>
        private ElementPlanerForm form;
        public ElementPlanerForm Form
        {
            private get
            {
                return form;
            }
            set
            {
                form = value;
            }
        }

        /// <summary>
        /// Each name is paired with the parameter type it must have, and OverrideParameter negates
        /// a value only when both the name and the type match.
        /// </summary>
        private const string Eckversatz = "Eckversatz";
        private const ParameterType EckversatzType = ParameterType.Length;
        private const string ThreeDX_Delta_Korrekturversatz = "3DX_Delta_Korrekturversatz";
        private const ParameterType ThreeDX_Delta_KorrekturversatzType = ParameterType.Length;
        private const string TwoDX_Versatzfaktor = "2DX_Versatzfaktor";
        private const ParameterType TwoDX_VersatzfaktorType = ParameterType.Integer;
        private const string ThreeDX_Versatzfaktor = "3DX_Versatzfaktor";
        private const ParameterType ThreeDX_VersatzfaktorType = ParameterType.Integer;
        private const string Rahmen_X_Anzahl = "Rahmen X Anzahl";
        private const ParameterType Rahmen_X_AnzahlType = ParameterType.Integer;

        #region IExternalEventHandler Methods

        /// <summary>
        /// A null form is rejected here because every later step reads its selections and flags
        /// without checking.
        /// </summary>
        public InsertElementHandler(ElementPlanerForm form)
        {
            Form = form ?? throw new ArgumentNullException("form");
        }

        /// <summary>
        /// It triggers as long as an event has been raised.
        /// </summary>
        public void Execute(UIApplication app)
        {
            // Placement needs a reference plus at least one target and one dependent; otherwise a
            // single input error is shown and nothing is created.
            if (Form.ReferenceElement != null && Form.TargetElements != null && Form.TargetElements.Count > 0 && Form.DependentElements != null && Form.DependentElements.Count > 0)
            {
                int successCount = 0;
                int failCount = 0;
                // Each target gets one copy of every dependent, so 3 targets and 2 dependents give
                // up to 6 new instances.
                foreach (FamilyInstance target in Form.TargetElements)
                {
                    bool targetIsValid = true;
                    // A validation pass runs before any transaction, so a target either has all of
                    // its dependents attempted or none of them.
                    foreach (FamilyInstance dependent in Form.DependentElements)
                    {
                        try
                        {
                            Level desiredLevel = RetrieveLevelOfNewInstance(Form.ReferenceElement, dependent, target);
                            if (desiredLevel == null)
                            {
                                // A target with no matching level counts every dependent as
                                // failed, so with 2 dependents one bad target adds 2 to failCount,
                                // and the loop stops at the first bad dependent.
                                failCount += Form.DependentElements.Count;
                                targetIsValid = false;
                                break;
                            }
                        }
                        catch (Exception)
                        {
                            // RetrieveLevelOfNewInstance wraps its errors in a new exception, and
                            // it is caught here with the same effect as a null level.
                            failCount += Form.DependentElements.Count;
                            targetIsValid = false;
                            break;
                        }
                    }

                    // The level is resolved again inside InsertFamilyInstant, so this pass only
                    // decides whether the target is used at all.
                    if (targetIsValid)
                    {
                        foreach (FamilyInstance dependent in Form.DependentElements)
                        {
                            try
                            {
                                // we create the new instance and place it on the desired position
                                FamilyInstance copiedFamilyInstance = InsertFamilyInstant(Form.ReferenceElement, target, dependent);
                                if (copiedFamilyInstance != null)
                                    successCount++;
                            }
                            catch (Exception ex)
                            {
                                // One failed copy is counted and reported on its own, and the
                                // remaining dependents of the same target are still tried.
                                failCount++;
                                System.Windows.Forms.MessageBox.Show(string.Format(Resources.VelvaTro.ErrorInsertingNewFamilyInstance, dependent.Symbol.Name, ex.Message), Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                            }
                        }
                    }
                }

                string failureReport;
                // The plural or singular resource text is chosen from the count, and the empty
                // string when nothing failed lets the summary below decide whether to append a
                // second line.
                if (failCount > 1)
                {
                    failureReport = string.Format(Resources.VelvaTro.FamilyInstancesFailedToBePlaced, failCount);
                }
                else if (failCount > 0)
                {
                    failureReport = Resources.VelvaTro.FamilyInstanceFailedToBePlaced;
                }
                else
                {
                    failureReport = string.Empty;
                }

                // The summary message is chosen from three success cases: several, one, or none.
                // The failure text is appended after a newline when there is any, and the none
                // case uses a warning icon.
                if (successCount > 1)
                {
                    if (string.IsNullOrEmpty(failureReport))
                    {
                        System.Windows.Forms.MessageBox.Show(string.Format(Resources.VelvaTro.FamilyInstancesSuccessfullyPlaced, successCount), Resources.VelvaTro.Report, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                    }
                    else
                    {
                        System.Windows.Forms.MessageBox.Show(string.Format(Resources.VelvaTro.FamilyInstancesSuccessfullyPlaced, successCount) + "\n" + failureReport, Resources.VelvaTro.Report, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                    }
                }
                else if (successCount > 0)
                {
                    if (string.IsNullOrEmpty(failureReport))
                    {
                        System.Windows.Forms.MessageBox.Show(Resources.VelvaTro.FamilyInstanceSuccessfullyPlaced, Resources.VelvaTro.Report, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                    }
                    else
                    {
                        System.Windows.Forms.MessageBox.Show(Resources.VelvaTro.FamilyInstanceSuccessfullyPlaced + "\n" + failureReport, Resources.VelvaTro.Report, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(failureReport))
                    {
                        System.Windows.Forms.MessageBox.Show(Resources.VelvaTro.NoFamilyInstanceIsPlaced, Resources.VelvaTro.Report, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                    }
                    else
                    {
                        System.Windows.Forms.MessageBox.Show(Resources.VelvaTro.NoFamilyInstanceIsPlaced + "\n" + failureReport, Resources.VelvaTro.Report, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                    }
                }
            }
            else
            {
                // Reached when the form's input is incomplete; no transaction has been opened at
                // this point.
                System.Windows.Forms.MessageBox.Show(Resources.VelvaTro.ErrorInputDataInsertFamilyInstanceFromGUI, Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        #endregion

        #region Helpers

        /// <summary>
        /// It creates a new instance of the dependent family instance, then places it on the desired 3D position.
        /// </summary>
        /// <param name="reference">It represents the family instance (retrieved from the link) that will be repositioned in either a level-based family instance or a work-plane-based family instance.</param>
        /// <param name="target">It represents the family instance from which we use the level as the reference for our task.</param>
        /// <param name="dependent">It represents the family instance that will be repositioned in either a level-based family instance or a work-plane-based family instance.</param>
        /// <returns>The just-inserted family instance.</returns>
        private FamilyInstance InsertFamilyInstant(FamilyInstance reference, FamilyInstance target, FamilyInstance dependent)
        {
            // Null inputs only show an error box and fall through to the final return null.
            if (reference != null && target != null && dependent != null)
            {
                //  Direction of Vectors
                //  f = facingOrientation
                //  l = handOrientation
                //  |   ^ f
                //  |   |
                //  |   |
                //  ----|==> l

                Level desiredLevel = RetrieveLevelOfNewInstance(reference, dependent, target);
                // The new instance is created in the dependent's document, and the link lookups
                // below search this same document.
                Document doc = dependent.Document;
                // The application's angle tolerance is reused below both for angle checks and for
                // comparing normal lengths.
                double angularTolerance = doc.Application.AngleTolerance;
                XYZ ref_f = reference.FacingOrientation;
                XYZ ref_l = reference.HandOrientation;
                XYZ d_f = dependent.FacingOrientation;
                XYZ d_l = dependent.HandOrientation;
                XYZ tar_f = target.FacingOrientation;
                XYZ tar_l = target.HandOrientation;
                // The cross product of facing and hand gives each instance's normal, which shows
                // its handedness: a flipped hand reverses it.
                XYZ ref_f_cross_ref_l_normalized = ref_f.CrossProduct(ref_l).Normalize();
                XYZ d_f_cross_d_l_normalized = d_f.CrossProduct(d_l).Normalize();
                XYZ tar_f_cross_tar_l_normalized = tar_f.CrossProduct(tar_l).Normalize();
                // The angle between the reference and target facing directions, from 0 to π,
                // drives every rotation below.
                double rAngleTo_tF = ref_f.AngleTo(tar_f);
                // The sum of two unit normals is zero only when they point in opposite directions,
                // for example (0,0,1) and (0,0,-1).
                bool isOppositeDirection = (ref_f_cross_ref_l_normalized + tar_f_cross_tar_l_normalized).IsZeroLength();
                // The location point is given in the coordinates of the element's own document, so
                // a linked element needs the link's placement added.
                XYZ ref_point = reference.GetLocationPoint();
                // an additional step where we retrieve the transformation if the element is from a link
                if (reference.Document.IsLinked)
                {
                    IEnumerable<Element> allLinks = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(typeof(Instance)).ToElements();
                    foreach (Element link in allLinks)
                    {
                        if (link is RevitLinkInstance)
                        {
                            string linkName = link.GetTypeAsElement().Name;
                            // if the link name equals the document title, or the title followed by a four-character extension such as ".rvt"
                            if (linkName.Length == reference.Document.Title.Length && linkName.Equals(reference.Document.Title) || linkName.Length - reference.Document.Title.Length == 4 && linkName.Substring(0, linkName.Length - 4).Equals(reference.Document.Title))
                            {
                                // Only the link transform's origin is added, which shifts the
                                // point by the link's translation.
                                ref_point = ref_point + ((link as RevitLinkInstance).GetTransform()).Origin;
                                break;
                            }
                        }
                    }
                }

                // The target point is treated the same way as the reference point above, with the
                // link found by the target document's title.
                XYZ tar_point = target.GetLocationPoint();
                // an additional step where we retrieve the transformation if the element is from a link
                if (target.Document.IsLinked)
                {
                    IEnumerable<Element> allLinks = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(typeof(Instance)).ToElements();
                    foreach (Element link in allLinks)
                    {
                        if (link is RevitLinkInstance)
                        {
                            string linkName = link.GetTypeAsElement().Name;
                            // if the link name equals the document title, or the title followed by a four-character extension such as ".rvt"
                            if (linkName.Length == target.Document.Title.Length && linkName.Equals(target.Document.Title) || linkName.Length - target.Document.Title.Length == 4 && linkName.Substring(0, linkName.Length - 4).Equals(target.Document.Title))
                            {
                                tar_point = tar_point + ((link as RevitLinkInstance).GetTransform()).Origin;
                                break;
                            }
                        }
                    }
                }

                XYZ origin = ref_point;
                // The dependent's offset from the reference point is the vector that gets carried
                // over to the target.
                XYZ d_point = dependent.GetLocationPoint() - origin;
                XYZ newPoint;
                // A dependent at the reference point is placed directly on the target point.
                if (d_point.IsZeroLength())
                {
                    newPoint = tar_point;
                }
                else
                {
                    XYZ rotated_d_point;
                    double rAngle = ref_f.AngleTo(d_point);
                    // An offset along the reference facing is rebuilt along the target facing with
                    // the same length; for example, an offset of length 2 along ref_f becomes
                    // 2·tar_f, and the opposite case uses -tar_f.
                    if (rAngle < angularTolerance)
                    {
                        rotated_d_point = d_point.GetLength() * tar_f;
                    }
                    else if (Math.Abs(rAngle - Math.PI) < angularTolerance)
                    {
                        rotated_d_point = d_point.GetLength() * -tar_f;
                    }
                    else
                    {
                        // Facings that are parallel keep the offset unchanged, and antiparallel
                        // facings negate it, so the rotation axis below is never built from a zero
                        // cross product.
                        if (rAngleTo_tF < angularTolerance)
                        {
                            rotated_d_point = d_point;
                        }
                        else if (Math.Abs(rAngleTo_tF - Math.PI) < angularTolerance)
                        {
                            rotated_d_point = -d_point;
                        }
                        else
                        {
                            // The offset is turned about ref_f × tar_f by the angle between the
                            // two facings; with ref_f (1,0,0) and tar_f (0,1,0) the axis is Z and
                            // the angle is π/2, so an offset of (0,3,0) becomes (-3,0,0).
                            rotated_d_point = Transform.CreateRotation(ref_f.CrossProduct(tar_f), rAngleTo_tF).OfVector(d_point);
                        }
                        // When the reference and target normals are opposite and the form asks for
                        // mirroring, the offset is reflected in the plane through the origin whose
                        // normal is the target hand direction.
                        if (isOppositeDirection && Form.MirrorTheNewCopyPosition)
                        {
                            rotated_d_point = Transform.CreateReflection(Plane.CreateByNormalAndOrigin(tar_l, XYZ.Zero)).OfVector(rotated_d_point);
                        }
                    }
                    // The final insertion point is the target point plus the rotated offset.
                    newPoint = tar_point + rotated_d_point;
                }

                // The dependent's facing goes through the same rotation and optional reflection as
                // the offset, giving the facing the new copy should have.
                XYZ rotated_d_f;
                if (rAngleTo_tF < angularTolerance)
                {
                    rotated_d_f = d_f;
                }
                else if (Math.Abs(rAngleTo_tF - Math.PI) < angularTolerance)
                {
                    rotated_d_f = -d_f;
                }
                else
                {
                    rotated_d_f = Transform.CreateRotation(ref_f.CrossProduct(tar_f), rAngleTo_tF).OfVector(d_f);
                }
                if (isOppositeDirection && Form.MirrorTheNewCopyPosition)
                {
                    rotated_d_f = Transform.CreateReflection(Plane.CreateByNormalAndOrigin(tar_l, XYZ.Zero)).OfVector(rotated_d_f);
                }

                FamilyInstance newFamilyInstance = null;
                // The placement type decides which NewFamilyInstance overload is used: the work
                // plane of the resolved level, or the level itself for both level arguments.
                bool isWorkPlaneBased = dependent.Symbol.Family.FamilyPlacementType.Equals(FamilyPlacementType.WorkPlaneBased);
                using (Transaction trans = new Transaction(doc, "Inserting new instance."))
                {
                    // Creation is committed in its own transaction so the new instance's
                    // orientation can be read before the corrective steps that follow.
                    trans.Start();
                    if (isWorkPlaneBased)
                    {
                        // The work-plane-based overload takes rotated_d_f as the reference
                        // direction, yet the actual facing is still checked and corrected below.
                        newFamilyInstance = doc.Create.NewFamilyInstance(desiredLevel.GetPlaneReference(), newPoint, rotated_d_f, dependent.Symbol);
                    }
                    else
                    {
                        newFamilyInstance = doc.Create.NewFamilyInstance(newPoint, dependent.Symbol, desiredLevel, desiredLevel, dependent.StructuralType);
                    }
                    trans.Commit();
                }

                if (newFamilyInstance != null)
                {
                    // Any leftover angle between the wanted facing and the facing Revit actually
                    // gave the new instance is removed by one extra rotation.
                    double angle = rotated_d_f.AngleTo(newFamilyInstance.FacingOrientation);
                    if (angle >= angularTolerance)
                    {
                        // Rotation Axis must be a line in the document in which the to be rotated element lies!!!
                        XYZ pt = newPoint;
                        XYZ endPt;
                        // At about π the cross product of the two facings has no usable direction,
                        // so the vertical axis is used, which turns a reversed facing around in
                        // plan.
                        if (Math.Abs(angle - Math.PI) < angularTolerance)
                        {
                            endPt = pt + XYZ.BasisZ;
                        }
                        else
                        {
                            // The axis newFacing × wanted points so that a positive rotation by
                            // the angle turns the current facing toward the wanted one.
                            endPt = pt + newFamilyInstance.FacingOrientation.CrossProduct(rotated_d_f);
                        }
                        Line axis = Line.CreateBound(pt, endPt);
                        using (Transaction trans = new Transaction(doc, "Orienting the new inserted instance."))
                        {
                            trans.Start();
                            ElementTransformUtils.RotateElement(doc, newFamilyInstance.Id, axis, angle);
                            trans.Commit();
                        }
                    }

                    // The normal is read after the rotation so that both hand checks compare the
                    // final orientation.
                    XYZ new_f_cross_new_l_normalized = newFamilyInstance.FacingOrientation.CrossProduct(newFamilyInstance.HandOrientation).Normalize();
                    // When this flag is set, the copy keeps the same handedness relation to the
                    // target that the dependent has to the reference; otherwise only the
                    // dependent's own handedness is kept.
                    if (Form.MatchTheNewCopyHandOrientation)
                    {
                        // The hand is flipped when the sum of the dependent and reference normals
                        // differs in length from the sum of the new copy and target normals. Each
                        // sum is about 0 when the two normals are opposite and about 2 when they
                        // agree, so a difference means the handedness relation was not kept. The
                        // comparison allows for rounding within the angular tolerance.
                        double distance = (d_f_cross_d_l_normalized + ref_f_cross_ref_l_normalized).GetLength();
                        double distance2 = (new_f_cross_new_l_normalized + tar_f_cross_tar_l_normalized).GetLength();
                        if (Math.Abs(distance - distance2) >= angularTolerance)
                        {
                            using (Transaction trans = new Transaction(doc, "Matching the new inserted instance's hand with the target element's hand."))
                            {
                                trans.Start();
                                // If flipHand does not flip the instance, the copy is mirrored in
                                // the plane through its location normal to its hand direction, and
                                // the copy is not kept because the last argument is false.
                                if (!newFamilyInstance.flipHand())
                                {
                                    Plane plane = Plane.CreateByNormalAndOrigin(newFamilyInstance.HandOrientation, newFamilyInstance.GetLocationPoint());
                                    try
                                    {
                                        if (ElementTransformUtils.CanMirrorElement(doc, newFamilyInstance.Id))
                                            ElementTransformUtils.MirrorElements(doc, new List<ElementId> { newFamilyInstance.Id }, plane, false);
                                        else
                                            System.Windows.Forms.MessageBox.Show(string.Format(Resources.VelvaTro.TheNewInsertedElementCanNotBeMirrored, newFamilyInstance.Name), Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                                    }
                                    catch (Exception)
                                    {
                                        System.Windows.Forms.MessageBox.Show(string.Format(Resources.VelvaTro.ErrorMirroringElement, newFamilyInstance.Name), Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                                    }
                                }
                                trans.Commit();
                            }
                        }
                    }
                    else
                    {
                        // Opposite normals of the dependent and the copy mean the copy came out
                        // with reversed handedness, so its hand is flipped, or the copy is
                        // mirrored when flipping is not possible.
                        if ((d_f_cross_d_l_normalized + new_f_cross_new_l_normalized).IsZeroLength())
                        {
                            using (Transaction trans = new Transaction(doc, "Adjusting the new inserted instance's hand."))
                            {
                                trans.Start();
                                if (!newFamilyInstance.flipHand())
                                {
                                    Plane plane = Plane.CreateByNormalAndOrigin(newFamilyInstance.HandOrientation, newFamilyInstance.GetLocationPoint());
                                    try
                                    {
                                        if (ElementTransformUtils.CanMirrorElement(doc, newFamilyInstance.Id))
                                            ElementTransformUtils.MirrorElements(doc, new List<ElementId> { newFamilyInstance.Id }, plane, false);
                                        else
                                            System.Windows.Forms.MessageBox.Show(string.Format(Resources.VelvaTro.TheNewInsertedElementCanNotBeMirrored, newFamilyInstance.Name), Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                                    }
                                    catch (Exception)
                                    {
                                        System.Windows.Forms.MessageBox.Show(string.Format(Resources.VelvaTro.ErrorMirroringElement, newFamilyInstance.Name), Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                                    }
                                }
                                trans.Commit();
                            }
                        }
                    }
                    // Values are copied from every writable dependent parameter except the ones
                    // that name the family or type.
                    List<Parameter> overridableParameters = GetOverridableParameters(dependent);
                    if (overridableParameters.Count > 0)
                    {
                        foreach (Parameter newFamilyInstanceParameter in newFamilyInstance.Parameters)
                        {
                            foreach (Parameter overridableParameter in overridableParameters)
                            {
                                // The level and host parameters are also skipped, so the copy
                                // keeps the level and host given at creation. Each match is
                                // written through OverrideParameter, which negates certain values
                                // when the position was mirrored.
                                if (newFamilyInstanceParameter.IsEqualTo(overridableParameter) && newFamilyInstanceParameter.Definition is InternalDefinition && (newFamilyInstanceParameter.Definition as InternalDefinition).BuiltInParameter != BuiltInParameter.FAMILY_LEVEL_PARAM && (newFamilyInstanceParameter.Definition as InternalDefinition).BuiltInParameter != BuiltInParameter.FAMILY_BASE_LEVEL_PARAM && (newFamilyInstanceParameter.Definition as InternalDefinition).BuiltInParameter != BuiltInParameter.FAMILY_HOST_PARAM)
                                {
                                    // we use IsEqualTo, not ==
                                    OverrideParameter(newFamilyInstanceParameter, overridableParameter, isOppositeDirection && Form.MirrorTheNewCopyPosition);
                                }
                            }
                        }
                    }
                }
                // The new instance is returned even if some parameter overrides failed, because
                // those failures are only shown in message boxes.
                return newFamilyInstance;
            }
            else
            {
                System.Windows.Forms.MessageBox.Show(Resources.VelvaTro.ErrorInputDataInsertFamilyInstance, Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
            return null;
        }

        /// <summary>
        /// Retrieve the level associated with the new instance.
        /// </summary>
        /// <param name="reference">It represents the family instance (retrieved from the link) that will be repositioned in either a level-based family instance or a work-plane-based family instance.</param>
        /// <param name="dependent">It represents the family instance that will be repositioned in either a level-based family instance or a work-plane-based family instance.</param>
        /// <param name="target">It represents the family instance from which we use the level as the reference for our task.</param>
        /// <returns>It returns the level associated with the new instance.</returns>
        private Level RetrieveLevelOfNewInstance(FamilyInstance reference, FamilyInstance dependent, FamilyInstance target)
        {
            // Any failure below, including the exceptions thrown by GetWorkPlaneOf, comes out as
            // one wrapped exception that Execute counts as a failed target.
            try
            {
                // Only work-plane-based families go through GetWorkPlaneOf, which throws for all
                // other placement types.
                bool isReferenceWorkPlaneBased = reference.Symbol.Family.FamilyPlacementType.Equals(FamilyPlacementType.WorkPlaneBased);
                bool isDependentWorkPlaneBased = dependent.Symbol.Family.FamilyPlacementType.Equals(FamilyPlacementType.WorkPlaneBased);
                bool isTargetWorkPlaneBased = target.Symbol.Family.FamilyPlacementType.Equals(FamilyPlacementType.WorkPlaneBased);

                // When differing types may be picked, the reference and target are compared by
                // their level or work plane; if they match, the dependent keeps its own level or
                // work plane.
                if (Form.CanPickDifferentTypes)
                {
                    if (isReferenceWorkPlaneBased && isTargetWorkPlaneBased)
                    {
                        if (GetWorkPlaneOf(reference).Equals(GetWorkPlaneOf(target)))
                        {
                            return isDependentWorkPlaneBased ? GetWorkPlaneOf(dependent) : dependent.GetLevel();
                        }
                    }
                    else if (isReferenceWorkPlaneBased)
                    {
                        if (GetWorkPlaneOf(reference).Equals(target.GetLevel()))
                        {
                            return isDependentWorkPlaneBased ? GetWorkPlaneOf(dependent) : dependent.GetLevel();
                        }
                    }
                    else if (isTargetWorkPlaneBased)
                    {
                        if (reference.GetLevel().Equals(GetWorkPlaneOf(target)))
                        {
                            return isDependentWorkPlaneBased ? GetWorkPlaneOf(dependent) : dependent.GetLevel();
                        }
                    }
                    else
                    {
                        if (reference.GetLevel().Equals(target.GetLevel()))
                        {
                            return isDependentWorkPlaneBased ? GetWorkPlaneOf(dependent) : dependent.GetLevel();
                        }
                    }
                }
                else
                {
                    // Otherwise the reference and target count as being on the same level when
                    // their Z values differ by less than 0.001 internal units.
                    if (Math.Abs(reference.GetLocationPoint().Z - target.GetLocationPoint().Z) < 0.001) // we compare if the z elevation of the reference is the same as the z elevation of the target
                    {
                        return isDependentWorkPlaneBased ? GetWorkPlaneOf(dependent) : dependent.GetLevel();
                    }
                }
                // if none of the conditions above yields to a result, we compute for the return value below and retrieve the level
                double zReference = reference.GetLocationPoint().Z - (isDependentWorkPlaneBased ? GetWorkPlaneOf(dependent).Elevation : dependent.GetLevel().Elevation);
                // The dependent level is moved by the reference-to-target height change; for
                // example, with reference Z 10, dependent level elevation 7 and target Z 25,
                // zReference is 3 and zTarget is 22.
                double zTarget = target.GetLocationPoint().Z - zReference;
                Level returnLevel = null;
                // The first level in the dependent's document whose elevation is within 0.001 of
                // zTarget is taken; if none matches, null is returned and Execute skips the
                // target.
                foreach (Element e in new FilteredElementCollector(dependent.Document).OfClass(typeof(Level)).ToElements())
                {
                    if (e != null && e is Level && Math.Abs((e as Level).Elevation - zTarget) < 0.001)
                    {
                        returnLevel = e as Level;
                        break;
                    }
                }
                return returnLevel;
            }
            catch (Exception ex)
            {
                // The inner message is kept in the new exception's text, but the original
                // exception object is not attached.
                throw new Exception(string.Format(Resources.VelvaTro.ErrorRetrievingLevelOfFamilyInstance, ex.Message));
            }
        }

        /// <summary>
        /// A method that gets the work plane of a work-plane-based family instance
        /// </summary>
        /// <param name="familyInstance">It represents the work-plane-based family instance whose work plane will be retrieved.</param>
        /// <returns>It returns the work plane of the work-plane-based family instance</returns>
        private Level GetWorkPlaneOf(FamilyInstance familyInstance)
        {
            // Calling this for a family that is not work-plane-based is an error, and
            // RetrieveLevelOfNewInstance calls it only after checking the placement type.
            if (!familyInstance.Symbol.Family.FamilyPlacementType.Equals(FamilyPlacementType.WorkPlaneBased))
            {
                throw new InvalidOperationException(string.Format(Resources.VelvaTro.FamilyInstanceIsNotWorkPlaneBased, familyInstance.Name));
            }

            // Host property returns the level or the reference plane associated with a family instance
            if (familyInstance.Host != null)
            {
                // Only a Level host gives a result; a grid, a reference plane, any other host
                // type, or no host each throw with their own message.
                if (familyInstance.Host is Level)
                {
                    return familyInstance.Host as Level;
                }
                else if (familyInstance.Host is Grid)
                {
                    throw new Exception(string.Format(Resources.VelvaTro.ErrorRetrievingWorkPlane_Grid, familyInstance.Name));
                }
                else if (familyInstance.Host is ReferencePlane)
                {
                    throw new Exception(string.Format(Resources.VelvaTro.ErrorRetrievingWorkPlane_RefPlane, familyInstance.Name));
                }
                // The host's runtime type name is added to the message so that unexpected host
                // kinds can be identified.
                throw new Exception(string.Format(Resources.VelvaTro.ErrorRetrievingWorkPlane, familyInstance.Name, familyInstance.Host.GetType().Name));
            }
            throw new Exception(string.Format(Resources.VelvaTro.ErrorRetrievingWorkPlane_Null, familyInstance.Name));
        }

        /// <summary>
        /// It looks for a revit link instance in a document that has a given family instance.
        /// </summary>
        /// <param name="familyInstance">It represents the family instance whose document is the link instance the method is looking for.</param>
        /// <param name="document">It represents the document where the link instance will be looked for.</param>
        /// <returns></returns>
        private RevitLinkInstance GetRevitLinkInstanceOf(FamilyInstance familyInstance, Document document)
        {
            // A link is matched only when its type name equals the family instance's document
            // title exactly; the first match is returned, or null when there is none.
            foreach (Element e in new FilteredElementCollector(document).OfClass(typeof(RevitLinkInstance)).OfCategory(BuiltInCategory.OST_RvtLinks).ToElements())
            {
                if (e != null && e is RevitLinkInstance && (e as RevitLinkInstance).GetTypeAsElement().Name.Equals(familyInstance.Document.Title))
                {
                    return e as RevitLinkInstance;
                }
            }
            return null;
        }

        /// <summary>
        /// Get all parameters that are overridable.
        /// </summary>
        /// <param name="element"></param>
        /// <returns>It returns a list of overridable parameters.</returns>
        private List<Parameter> GetOverridableParameters(Element element)
        {
            List<Parameter> list = new List<Parameter>();
            foreach (Parameter parameter in element.Parameters)
            {
                // Parameters are excluded by built-in id, so shared and project parameters that
                // are writable are always included.
                if (!parameter.IsReadOnly && parameter.Id.IntegerValue != (int)BuiltInParameter.ELEM_FAMILY_AND_TYPE_PARAM && parameter.Id.IntegerValue != (int)BuiltInParameter.ELEM_FAMILY_PARAM && parameter.Id.IntegerValue != (int)BuiltInParameter.ELEM_TYPE_PARAM && parameter.Id.IntegerValue != (int)BuiltInParameter.SYMBOL_FAMILY_NAME_PARAM && parameter.Id.IntegerValue != (int)BuiltInParameter.SYMBOL_FAMILY_AND_TYPE_NAMES_PARAM && parameter.Id.IntegerValue != (int)BuiltInParameter.SYMBOL_NAME_PARAM)
                {
                    list.Add(parameter);
                }
            }
            return list;
        }

        /// <summary>
        /// It does what's necessary to replicate the value from one paremeter to another depending on the criteria provided.
        /// </summary>
        /// <param name="newInstanceParameter">It represents the parameter to be overriden.</param>
        /// <param name="dependentParameter">It represents the parameter used when overriding.</param>
        /// <param name="positionIsMirrored">A boolean value indicating whether the position of the new instance is mirrored in a plane.</param>
        private void OverrideParameter(Parameter newInstanceParameter, Parameter dependentParameter, bool positionIsMirrored)
        {
            try
            {
                // The pairing of name and type decides which parameters hold a signed offset to
                // negate, such as a length of 0.5 becoming -0.5.
                bool isValueTypeLength = newInstanceParameter.Definition.Name.Equals(Eckversatz) && newInstanceParameter.Definition.ParameterType.Equals(EckversatzType) || newInstanceParameter.Definition.Name.Equals(ThreeDX_Delta_Korrekturversatz) && newInstanceParameter.Definition.ParameterType.Equals(ThreeDX_Delta_KorrekturversatzType);
                // The three integer parameters are negated the same way, for example 2 becomes -2.
                bool isValueTypeInteger = newInstanceParameter.Definition.Name.Equals(TwoDX_Versatzfaktor) && newInstanceParameter.Definition.ParameterType.Equals(TwoDX_VersatzfaktorType) || newInstanceParameter.Definition.Name.Equals(ThreeDX_Versatzfaktor) && newInstanceParameter.Definition.ParameterType.Equals(ThreeDX_VersatzfaktorType) || newInstanceParameter.Definition.Name.Equals(Rahmen_X_Anzahl) && newInstanceParameter.Definition.ParameterType.Equals(Rahmen_X_AnzahlType);
                // Negation applies only when the position was mirrored; every other parameter goes
                // to SetValue, and no transaction is opened for that call here.
                if ((isValueTypeLength || isValueTypeInteger) && positionIsMirrored)
                {
                    // The transaction is opened on the document of the parameter's own element, so
                    // it covers the new instance.
                    using (Transaction trans = new Transaction(newInstanceParameter.Element.Document, "Overriding parameter."))
                    {
                        trans.Start();
                        if (isValueTypeLength)
                        {
                            newInstanceParameter.Set(-dependentParameter.AsDouble());
                        }
                        else
                        {
                            newInstanceParameter.Set(-dependentParameter.AsInteger());
                        }
                        trans.Commit();
                    }
                }
                else
                {
                    newInstanceParameter.SetValue(dependentParameter);
                }
            }
            catch (Exception ex)
            {
                // A failed override is shown and then swallowed, so the remaining parameters are
                // still copied.
                System.Windows.Forms.MessageBox.Show(string.Format(Resources.VelvaTro.ErrorOverridingParameterX, newInstanceParameter.Definition.Name, ex.Message), Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// To give the current external event handler an unique name for other classes when managing externale vents
        /// </summary>
        /// <returns></returns>
        public string GetName()
        {
            // A fixed name that identifies this handler to the external event machinery.
            return "InsertElementHandler";
        }
        #endregion
    }
}
