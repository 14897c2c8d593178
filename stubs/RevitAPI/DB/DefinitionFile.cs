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
            Groups = new DefinitionGroups { file = this };
            var groups = new Dictionary<string, DefinitionGroup>();
            foreach (var line in File.ReadAllLines(filename))
            {
                var f = line.Split('\t');
                if (f[0] == "GROUP" && f.Length >= 3) Groups.items.Add(groups[f[1]] = new DefinitionGroup(f[2]) { id = f[1], file = this });
                else if (f[0] == "PARAM" && f.Length >= 6 && groups.ContainsKey(f[5]))
                {
                    ParameterType t;
                    if (!Enum.TryParse(f[3] == "YESNO" ? "YesNo" : f[3], true, out t)) t = ParameterType.Text;
                    var g = groups[f[5]];
                    g.Definitions.items.Add(new ExternalDefinition(f[2], Guid.Parse(f[1]), t, g, f.Length > 7 ? f[7] : "") { Visible = f.Length <= 6 || f[6] != "0" });
                }
            }
        }

        public string Filename { get; private set; }
        public DefinitionGroups Groups { get; private set; }

        /// <summary>Writes the groups and definitions back to the file in Revit's format (after a Create).</summary>
        internal void Save()
        {
            var lines = new List<string> { "# This is a Revit shared parameter file.", "# Do not edit manually.", "*META\tVERSION\tMINVERSION", "META\t2\t1", "*GROUP\tID\tNAME" };
            foreach (var g in Groups) lines.Add("GROUP\t" + g.id + "\t" + g.Name);
            lines.Add("*PARAM\tGUID\tNAME\tDATATYPE\tDATACATEGORY\tGROUP\tVISIBLE\tDESCRIPTION\tUSERMODIFIABLE");
            foreach (var g in Groups)
                foreach (ExternalDefinition d in g.Definitions)
                    lines.Add(string.Join("\t", "PARAM", d.GUID.ToString(), d.Name, d.ParameterType == ParameterType.YesNo ? "YESNO" : d.ParameterType.ToString().ToUpperInvariant(), "", g.id, d.Visible ? "1" : "0", d.Description, "1"));
            File.WriteAllLines(Filename, lines);
        }
    }
}
