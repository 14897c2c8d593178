/*
 * Removes the entry whose ProductName matches the first argument from a shared XML list of
 * installed applications and saves the list. Once the root element has no children, it also
 * deletes the per-year add-in manifest files and two shared document folders. The exit code is 0
 * on success and -1 if the argument is missing or any step throws.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;

namespace PostUnInstall
{
    class Program
    {
        static int Main(string[] args)
        {
            try
            {
                #region  Arguments check
                // Without a product name there is nothing to match, so the run ends before the
                // file is read.
                if (args.Length < 1)
                {
                    return -1;
                }
                #endregion
                string productName = @args[0];
                string path = @"C:\Users\Public\Documents\RaldeRio\ApplicationsManager\ApplicationsManager.xml";
                XmlDocument appsListDoc = new XmlDocument();
                appsListDoc.Load(path);
                XmlNode root = appsListDoc.GetElementsByTagName("VelvaTroApps").Item(0);
                XmlNodeList products = root.ChildNodes;
                int i = 0;
                // The scan stops at the first child whose ProductName exactly equals the argument
                // (a case-sensitive match); if none matches, i ends equal to Count.
                for (; i < products.Count; i++)
                {
                    string prdNameXmlValue = products[i].Attributes["ProductName"].Value;
                    if (productName.Equals(prdNameXmlValue))
                    {
                        break;
                    }
                }
                // The file is saved only when an entry was actually removed.
                if (i < products.Count)
                {
                    root.RemoveChild(products[i]);
                    appsListDoc.Save(path);
                }
                // This check also runs when nothing was removed, so an already empty list still
                // triggers the cleanup.
                if (!root.HasChildNodes)
                {
                    List<string> paths = new List<string>();
                    paths.Add(@"C:\ProgramData\Autodesk\Revit\Addins\2017\ZENRABEX REVIT ApplicationsManager.addin");
                    paths.Add(@"C:\ProgramData\Autodesk\Revit\Addins\2018\ZENRABEX REVIT ApplicationsManager.addin");
                    paths.Add(@"C:\ProgramData\Autodesk\Revit\Addins\2019\ZENRABEX REVIT ApplicationsManager.addin");
                    paths.Add(@"C:\ProgramData\Autodesk\Revit\Addins\2020\ZENRABEX REVIT ApplicationsManager.addin");
                    foreach (string pth in paths)
                    {
                        if (System.IO.File.Exists(pth))
                        {
                            System.IO.File.Delete(pth);
                        }
                    }
                    // The delete is recursive, and a missing folder throws, which ends the run
                    // with -1.
                    System.IO.Directory.Delete(@"C:\Users\Public\Documents\RaldeRio\ApplicationsManager", true);
                    System.IO.Directory.Delete(@"C:\Users\Public\Documents\RaldeRio\Handbuch", true);
                }
            }
            catch (InvalidOperationException)
            {
                return -1;
            }
            catch (Exception)
            {
                return -1;
            }
            return 0;
        }
    }
}
