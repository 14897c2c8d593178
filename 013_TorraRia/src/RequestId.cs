/*
 * Names each request kind with a fixed integer code from 0 to 8.
 */
using System.Windows.Forms;
using Autodesk.Revit.UI;

namespace TorraRia
{
    public enum RequestId
    {
        /// <summary>
        /// Zero, so a default RequestId value reads as None.
        /// </summary>
        None = 0,
        SetDataValues = 1,
        GetDataValues = 2,
        InitParameterUpdate = 3,
        UpdateParameter = 4,
        UpdateElementParameters = 5,
        UpdateElementParameter = 6,
        UpdateFamilyParameters = 7,
        UpdateFamilyParameter = 8,
    }
}
