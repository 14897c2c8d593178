/*
 * Holds a list of class-to-image entries and moves the whole object to and from an XML file with
 * XmlSerializer. FromXmlFile and ToXmlFile read and write that same shape of file.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using log4net;

namespace FenroNor.PlantToolsCommon.ClassImages
{
    public class ClassImagesMapping
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(ClassImagesMapping));

        /// <summary>
        /// One mapping entry. ClassImagesProvider uses ProjectPartType to choose the lookup table
        /// that ImageName goes into, and treats ImageName as a PNG file name without its extension.
        /// </summary>
        public class ClassImageData
        {
            public string ClassName { get; set; }
            public string ProjectPartType { get; set; }
            public string ImageName { get; set; }
        }

        public static ClassImagesMapping FromXmlFile(string fullFileName)
        {
            using (var fs = new FileStream(fullFileName, FileMode.Open, FileAccess.Read))
            {
                var serializer = new XmlSerializer(typeof(ClassImagesMapping));
                return (ClassImagesMapping)serializer.Deserialize(fs);
            }
        }

        public void ToXmlFile(string fullFileName)
        {
            // Truncate empties an existing file before writing, so a shorter document leaves no
            // old bytes behind. Create is used when the file does not exist yet.
            var mode = File.Exists(fullFileName) ? FileMode.Truncate : FileMode.Create;

            using (var fs = new FileStream(fullFileName, mode, FileAccess.Write))
            {
                var serializer = new XmlSerializer(GetType());
                serializer.Serialize(fs, this);
            }
        }
          
        public List<ClassImageData> MappingList { get; set; }
    }
}
