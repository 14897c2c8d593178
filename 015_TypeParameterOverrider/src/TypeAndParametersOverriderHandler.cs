using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Type_Parameter_Overrider.Forms;

namespace Type_Parameter_Overrider
{
    /// <summary>The requests that the overrider form raises, one external event each.</summary>
    public enum OverriderRequest
    {
        SelectReferenceElement,
        SelectTargetElement,
        SelectMultipleTargetElements,
        DeselectTargetElements,
        ApplyReferenceParameters,
        ApplyReferenceTypeAndParameters
    }

    /// <summary>
    /// Runs one request of the overrider form in Revit's API context through RevitOperations and
    /// hands the result back to the form's callbacks (EventObject).
    /// </summary>
    public class TypeAndParametersOverriderHandler : IExternalEventHandler
    {
        private readonly OverriderRequest request;

        public TypeAndParametersOverriderHandler(OverriderRequest request)
        {
            this.request = request;
        }

        public string GetName()
        {
            return "TypeAndParametersOverrider." + request;
        }

        public void Execute(UIApplication app)
        {
            TypeAndParametersOverriderForm form = TypeAndParametersOverriderForm.Instance;
            RevitOperations operations = new RevitOperations(app);
            switch (request)
            {
                case OverriderRequest.SelectReferenceElement:
                    form.onReferenceElementSelected(this, new EventObject(Pick(operations, Resources.VelvaTro.SelectReferenceElement, Resources.VelvaTro.ErrorReferenceElementCanNotBeSelected)));
                    break;
                case OverriderRequest.SelectTargetElement:
                    form.onTargetElementSelected(this, new EventObject(Pick(operations, Resources.VelvaTro.SelectTargetElement, Resources.VelvaTro.ErrorTargetElementCanNotBeSelected)));
                    break;
                case OverriderRequest.SelectMultipleTargetElements:
                    List<Element> targets = null;
                    try
                    {
                        targets = operations.GetSelectedElementsOfFamilyOf(form.TargetElement, Resources.VelvaTro.SelectMoreTargetElements);
                    }
                    catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                    {
                    }
                    catch (Exception ex)
                    {
                        ShowError(Resources.VelvaTro.PleaseSelectOtherTargetElements, ex);
                    }
                    form.onMultipleTargetElementsSelected(this, new EventObject(targets));
                    break;
                case OverriderRequest.DeselectTargetElements:
                    operations.ClearSelection();
                    break;
                case OverriderRequest.ApplyReferenceParameters:
                    Apply(form, operations, false);
                    break;
                case OverriderRequest.ApplyReferenceTypeAndParameters:
                    Apply(form, operations, true);
                    break;
            }
        }

        /// <summary>The user's pick as RevitOperations gives it; empty slots when cancelled or refused.</summary>
        private static Element[] Pick(RevitOperations operations, string prompt, string error)
        {
            try
            {
                return operations.GetSelectedElement(prompt);
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
            }
            catch (Exception ex)
            {
                ShowError(error, ex);
            }
            return new Element[4];
        }

        /// <summary>
        /// Transfers the chosen parameters to the target (and the other targets where the user
        /// said so), after giving them the reference's type when replaceType is set; reports
        /// {edited or replaced elements, parameters}.
        /// </summary>
        private void Apply(TypeAndParametersOverriderForm form, RevitOperations operations, bool replaceType)
        {
            List<Element> targets = new List<Element> { form.TargetElement };
            if ((replaceType ? form.ReplaceMultipleElements : form.OverrideMultipleElements) && form.TargetElements != null)
                targets.AddRange(form.TargetElements);

            int elements = 0, parameters = 0;
            foreach (Element target in targets)
            {
                try
                {
                    if (replaceType)
                        operations.ChangeFamilySymbol(target, form.ReferenceElement);
                    int number = 0;
                    operations.OverrideParameters(target, form.ParametersToBeOverridden, ref number);
                    if (replaceType || number > 0)
                        elements++;
                    parameters += number;
                }
                catch (Exception ex)
                {
                    ShowError(Resources.VelvaTro.ErrorTransferringParametersToTargetElement, ex);
                    if (replaceType)
                        form.onElementsTypeCanNotBeChanged(this, EventArgs.Empty);
                    else
                        form.onElementCanNotBeEdited(this, EventArgs.Empty);
                }
            }

            EventObject result = new EventObject(new int[] { elements, parameters });
            if (replaceType)
                form.onElementsTypeIsChanged(this, result);
            else
                form.onParametersAreOverridden(this, result);
        }

        private static void ShowError(string text, Exception ex)
        {
            Trace.WriteLine(string.Format("{0} - {1}", DateTime.Now, ex));
            MessageBox.Show(text + "\n" + ex.Message, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
    }
}
