using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Type_Parameter_Overrider.Forms;

namespace Type_Parameter_Overrider
{
    /// <summary>
    /// Shows the modeless overrider form; its buttons raise the six external events, whose
    /// handlers work in Revit's API context and answer through the form's callbacks.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class CmdTypeAndParametersOverrider : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            TypeAndParametersOverriderForm form = TypeAndParametersOverriderForm.Instance;
            form.SelectReferenceElementEvent = Create(OverriderRequest.SelectReferenceElement);
            form.SelectTargetElementEvent = Create(OverriderRequest.SelectTargetElement);
            form.SelectMultipleTargetElementsEvent = Create(OverriderRequest.SelectMultipleTargetElements);
            form.DeselectTargetElementsEvent = Create(OverriderRequest.DeselectTargetElements);
            form.ApplyReferenceParametersEvent = Create(OverriderRequest.ApplyReferenceParameters);
            form.ApplyReferenceTypeAndParametersEvent = Create(OverriderRequest.ApplyReferenceTypeAndParameters);
            form.Show();
            return Result.Succeeded;
        }

        private static ExternalEvent Create(OverriderRequest request)
        {
            return ExternalEvent.Create(new TypeAndParametersOverriderHandler(request));
        }
    }
}
