/*
 * Defines the request codes for the handler, one enum value per kind of request to read, set or
 * update data values and family or element parameters.
 */
using System.Windows;

using log4net;

using Autodesk.Revit;
using Autodesk.Revit.UI;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;

//VelvaTro
using VelvaTro;
using VelvaTro_Utils;

using FamilyLoader_Utils;

namespace FamilyLoader
{
    #region Handler Request

    public enum RequestId
    {
        /// <summary>
        /// None is the zero value, so a RequestId field that was never assigned reads as None.
        /// </summary>
        None,
        SetDataValues,
        GetDataValues,

        InitParameterUpdate,
        UpdateParameter,
        UpdateElementParameters,
        UpdateElementParameter,
        UpdateFamilyParameters,
        UpdateFamilyParameter
    }

    #endregion // Handler Request
}
