/*
 * Configuration element holding one string attribute named "value", read and written through the
 * base class indexer so the configuration system parses it from the config XML.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using log4net;
using UIApp = Autodesk.Revit.UI.UIApplication;
using System.Windows.Forms;
using Microsoft.Win32;
using Autodesk.Revit.UI.Selection;
using DalroMex;
using System.Configuration;

namespace TorraRia
{
    public class UrlConfigElement : ConfigurationElement
    {
        [ConfigurationProperty("value")]
        public string Value
        {
            get { return (string)this["value"]; }
            set { this["value"] = value; }
        }
    }
}
