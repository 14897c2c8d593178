/*
 * Reads database connection data from link files. ParseFile takes the first Provider line out of a
 * UTF-16 text file and expands [Key] placeholders with the given PathVariables. GetInitialCatalog
 * deserializes an XML file into DatabaseLink and returns one parameter's value. Only ParseFile
 * resolves its path through PathVariables, and only when some are supplied.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Serialization;


namespace FenroNor.PlantToolsCommon
{
    public static class UdlHelper
    {
        public static string ParseFile(string filePath, PathVariables variables)
        {
            if (variables != null)
            {
                filePath = variables.SolvePath(filePath, true, "");
            }

            // Read file stream
            string connectString = File.ReadAllText(filePath, Encoding.Unicode);

            //Retrieve connexion string
            Regex regex = new Regex(@"(Provider[^;]*);(.*)", RegexOptions.Multiline);
            // Groups[0] is the whole match, running from the first "Provider" to the end of that
            // line because . never crosses a newline. With no match the result stays empty.
            Match m = regex.Match(connectString);
            string retString = "";
            if (m.Success)
            {
                retString = m.Groups[0].ToString();
            }

            retString = retString.ProcessVariables(variables);

            return retString;
        }

        public static string GetInitialCatalog(string path)
        {
            string initialCatalog = "";

            try
            {
                using (Stream stream = File.OpenRead(path))
                {
                    XmlReaderSettings settings = new XmlReaderSettings();
                    settings.DtdProcessing = DtdProcessing.Ignore;
                    settings.XmlResolver = null;

                    using (XmlReader xmlReader = XmlReader.Create(stream, settings))
                    {
                        XmlSerializer reader = new XmlSerializer(typeof(DatabaseLink));
                        DatabaseLink link = (DatabaseLink)reader.Deserialize(xmlReader);

                        // The name match is exact and case-sensitive. A missing entry, a missing
                        // Parameter list or any read or XML error ends in the empty catch, so the
                        // method returns an empty string.
                        initialCatalog = link.parameters
                            .Where(item => item.name.Equals("Initial Catalog"))
                            .FirstOrDefault().value;
                    }
                }
            }
            catch { }

            return initialCatalog;
        }

        #region Inner classes
        /// <summary>
        /// The root element defaults to DatabaseLink, with Parameter elements directly beneath it,
        /// each holding Name and Value child elements.
        /// </summary>
        public class DatabaseLink
        {
            // Lists require an additional "ElementAttribute" declaration
            [XmlElement("Parameter")]
            public List<DatabaseLinkParameter> parameters;
        }

        public class DatabaseLinkParameter
        {
            [XmlElement("Name")]
            public string name;

            [XmlElement("Value")]
            public string value;
        }

        #endregion
    }
}
