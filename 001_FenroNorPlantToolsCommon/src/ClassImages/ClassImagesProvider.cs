/*
 * Returns an image for a class name. On first use it loads a mapping XML from the common
 * application data folder and sorts the entries into three case-insensitive tables: P&ID-only,
 * 3D-only and common. A lookup tries the table for the requested project type, then falls back to
 * the common table. Table values start as image names and are replaced by the loaded Image the
 * first time its file is read, so later calls reuse it. All of this state is static and shared by
 * every caller.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;

using log4net;

namespace FenroNor.PlantToolsCommon.ClassImages
{
    public static class ClassImagesProvider
    {

        private static readonly ILog Log = LogManager.GetLogger(typeof(ClassImagesProvider));
        private const string ClassImagesMappingRelativePath = @"FenroNor/PlantTools/General/ClassImages";
        private const string ClassImagesMappingXmlFile = "Mapping.xml";

        /// <summary>
        /// Set only by the first successful read. After that the mapping is never reloaded.
        /// </summary>
        private static ClassImagesMapping _mapping;

        /// <summary>
        /// Each value is either an image-name string taken from the mapping or an Image that has
        /// already been loaded or set.
        /// </summary>
        private static Dictionary<string, object> _pidDict;
        private static Dictionary<string, object> _p3DDict;
        private static Dictionary<string, object> _commonDict;

        public static Image GetClassImage(string className, bool isP3D)
        {
            // If reading or parsing fails, the error is logged at debug level and null is
            // returned. _mapping stays null, so the next call tries again.
            if (_mapping == null)
            {
                try
                {
                    _mapping = ClassImagesMapping.FromXmlFile(System.IO.Path.Combine(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ClassImagesMappingRelativePath), ClassImagesMappingXmlFile));
                    InitializeDictionaries();
                }
                catch (Exception e)
                {
                    Log.Debug("[GetClassImage]", e);
                    return null;
                }
            }

            if (_mapping != null)
            {
                Image img;
                if (isP3D)
                {
                    img = GetImage(_p3DDict, className);
                }
                else
                {
                    img = GetImage(_pidDict, className);
                }

                // The common table is also tried when the class is in the type table but its file
                // is missing or cannot be loaded.
                if (img == null)
                {
                    img = GetImage(_commonDict, className);
                }

                return img;
            }



            return null;
        }

        /// <summary>
        /// Does nothing before the tables exist, that is, before a successful GetClassImage. It
        /// never writes the common table. A stored Image is returned directly by later lookups
        /// because GetImage checks for an Image first.
        /// </summary>
        public static void SetClassImage(string objectClassName, bool isP3D, Image image)
        {
            if (isP3D)
            {
                if (_p3DDict != null)
                {
                    _p3DDict[objectClassName] = image;
                }
            }
            else
            {
                if (_pidDict != null)
                {
                    _pidDict[objectClassName] = image;
                }
            }
        }

        /// <summary>
        /// Returns null when the key is absent, the value is null or empty, the PNG is missing, or
        /// loading throws. For example, the value "Pump" resolves to
        /// CommonApplicationData/FenroNor/PlantTools/General/ClassImages/Pump.png.
        /// </summary>
        private static Image GetImage(Dictionary<string, object> dict, string className)
        {
            if (dict == null)
                return null;

            if (dict.ContainsKey(className))
            {
                var result = dict[className];

                var img = result as Image;
                if (img == null)
                {
                    var imgName = result as string;
                    if (!string.IsNullOrEmpty(imgName))
                    {
                        var fileName = System.IO.Path.Combine(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ClassImagesMappingRelativePath), imgName + ".png");

                        if (File.Exists(fileName))
                        {
                            try
                            {
                                img = Image.FromFile(fileName);
                                // Replacing the name with the Image means the file is opened at
                                // most once per class per table.
                                dict[className] = img;
                            }
                            catch (Exception)
                            {

                            }
                        }
                    }
                }

                return img;
            }

            return null;
        }

        private static void InitializeDictionaries()
        {
            // The tables are recreated empty on every call, so any images set earlier are
            // discarded.
            _pidDict = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            _p3DDict = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            _commonDict = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

            if (_mapping == null)
                return;

            if (_mapping.MappingList != null)
            {
                foreach (var item in _mapping.MappingList)
                {
                    // Entries with an empty ClassName are skipped. A repeated class name in the
                    // same table is overwritten by the later entry.
                    if (!string.IsNullOrEmpty(item.ClassName))
                    {
                        // определяем к какой группе классов относится базовый класс
                        var isPid = false;
                        var isP3D = false;

                        if (!string.IsNullOrEmpty(item.ProjectPartType))
                        {
                            isPid = item.ProjectPartType.IndexOf("PID", 0, StringComparison.OrdinalIgnoreCase) >= 0;
                            isP3D = item.ProjectPartType.IndexOf("3D", 0, StringComparison.OrdinalIgnoreCase) >= 0;
                        }

                        // Matching is a case-insensitive substring test. "PID" goes to the P&ID
                        // table and "P3D" to the 3D table. "PID/3D", an empty value, or a value
                        // containing neither goes to the common table.
                        if (isPid && isP3D || !isPid && !isP3D)
                        {
                            _commonDict[item.ClassName] = item.ImageName;
                        }
                        else if (isPid)
                        {
                            _pidDict[item.ClassName] = item.ImageName;
                        }
                        else if (isP3D)
                        {
                            _p3DDict[item.ClassName] = item.ImageName;
                        }
                    }
                }
            }
        }
    }
}
