// Stand-in for Revit's DefinitionFile: the shared parameter file (Revit's tab-separated text), read for real.
using System;
using System.Collections.Generic;
using System.IO;

namespace Autodesk.Revit.DB
{
    public class DefinitionFile
    {
        internal DefinitionFile(string filename)
        {
            Filename = filename;
            Groups = new DefinitionGroups();
            var groups = new Dictionary<string, DefinitionGroup>();
            foreach (var line in File.ReadAllLines(filename))
            {
                var f = line.Split('\t');
                if (f[0] == "GROUP" && f.Length >= 3) Groups.items.Add(groups[f[1]] = new DefinitionGroup(f[2]));
                else if (f[0] == "PARAM" && f.Length >= 6 && groups.ContainsKey(f[5]))
                {
                    ParameterType t;
                    if (!Enum.TryParse(f[3] == "YESNO" ? "YesNo" : f[3], true, out t)) t = ParameterType.Text;
                    var g = groups[f[5]];
                    g.Definitions.items.Add(new ExternalDefinition(f[2], Guid.Parse(f[1]), t, g, f.Length > 7 ? f[7] : ""));
                }
            }
        }

        public string Filename { get; private set; }
        public DefinitionGroups Groups { get; private set; }
    }
}
