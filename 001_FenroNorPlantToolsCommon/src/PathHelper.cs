using System;
using System.IO;
using System.Runtime.Serialization;
using System.Text;
using System.Text.RegularExpressions;
using System.Linq;
using FenroNor.PlantToolsCommon.Resources;
using log4net;


namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Carries the file system failures of AssurePathExist with a localized message.
    /// </summary>
    [Serializable]
    public class PathHelperException : System.Exception
    {
        public PathHelperException() { }
        public PathHelperException(string message) : base(message) { }
        public PathHelperException(string message, System.Exception inner) : base(message, inner) { }
        protected PathHelperException(
            System.Runtime.Serialization.SerializationInfo info,
            System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }

    public static class PathHelper
    {
        public static bool AreFilePathsEqual(string filePath1, string filePath2)
        {
            // Empty input throws ArgumentNullException just as null does.
            if (string.IsNullOrEmpty(filePath1))
            {
                throw new ArgumentNullException("filePath1");
            }

            if (string.IsNullOrEmpty(filePath2))
            {
                throw new ArgumentNullException("filePath2");
            }

            if (filePath1 == filePath2)
            {
                return true;
            }


            // The comparison is ordinal and case-sensitive after GetFullPath resolves relative
            // parts against the current directory. "C:\A" and "c:\a" count as different.
            filePath1 = Path.GetFullPath(filePath1);
            filePath2 = Path.GetFullPath(filePath2);
            return filePath1 == filePath2;
        }

        public static void AssurePathExist(string path)
        {
            if(!Directory.Exists(path))
            {
                // The narrower IOException subtypes must stay caught before IOException itself. A
                // null path lands in the ArgumentException branch, since ArgumentNullException
                // derives from it. Each failure is rethrown as PathHelperException with a
                // localized message and the original as inner exception.
                try
                {
                    Directory.CreateDirectory(path);
                }
                catch(ArgumentException e)
                {
                    string message = string.Format(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidDirectory, path);
                    throw new PathHelperException(message, e);
                }
                catch(System.UnauthorizedAccessException e)
                {
                    throw new PathHelperException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_SavePermissionRequired, e);
                }
                catch(PathTooLongException e)
                {
                    throw new PathHelperException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_PathTooLong, e);
                }
                catch(DirectoryNotFoundException e)
                {
                    string message = string.Format(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_PathNotFound, path);
                    throw new PathHelperException(message, e);
                }
                catch(IOException e)
                {
                    throw new PathHelperException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_ErrorDuringFileSaving, e);
                }
            }
        }

        /// <summary>
        /// checks a path to check if it starts with a given path start
        /// </summary>
        /// <param name="path">The path to check</param>
        /// <param name="start">The starting path to check if the real path starts with</param>
        /// <returns>true if the path starts with the start</returns>
        public static bool CheckStartsWithPath(string path, string start)
        {
            // The comparison is per component and case-sensitive, and either separator matches. So
            // "C:\ab" does not start with "C:\a". An empty start gives false; equal paths give
            // true.
            string[] pathPathParts = GetPathComponents(path);
            string[] startPathParts = GetPathComponents(start);

            if (pathPathParts == null || startPathParts == null)
            {
                return false;
            }

            // check that we have at least some path parts
            if (pathPathParts.Length == 0)
            {
                return false;
            }

            if (pathPathParts.Length < startPathParts.Length)
            {
                return false;
            }

            for (int i = 0; i < startPathParts.Length; i++)
            {
                if (pathPathParts[i] != startPathParts[i])
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// replaces a part of a path with a given path
        /// </summary>
        /// <param name="initialPath">the path to work with</param>
        /// <param name="partToReplace">the part of the initial path to replace</param>
        /// <param name="replacement">The new path which replaces the given path</param>
        /// <returns>The new path</returns>
        public static string ReplacePathFirstPart(string initialPath, string partToReplace, string replacement)
        {
            // Only the number of components in partToReplace is used; their text is not compared
            // with initialPath. Example: "C:\a\b\c" with "C:\a" and "\\srv\share" gives [\\, srv,
            // share] + [b, c], which rebuilds to "\\srv\share\b\c".
            string[] pathInitialParts = GetPathComponents(initialPath);
            string[] pathToReplaceParts = GetPathComponents(partToReplace);
            string[] replacementParts = GetPathComponents(replacement);

            if ( (pathInitialParts == null) ||
                 (pathToReplaceParts == null) ||
                 (replacementParts == null) ||
                 (pathInitialParts.Length == 0) ||
                 (pathToReplaceParts.Length == 0) ||
                 (replacementParts.Length == 0) ||
                 (pathToReplaceParts.Length > pathInitialParts.Length))
            {
                return initialPath;
            }

            string[] allPathParts = new string[replacementParts.Length + pathInitialParts.Length - pathToReplaceParts.Length];

            // copy all the replacement to the start of the new path
            for (int i = 0; i < replacementParts.Length; i++)
            {
                allPathParts[i] = replacementParts[i];
            }

            // copy the initial path
            int remainigReoplacementCount = pathInitialParts.Length - pathToReplaceParts.Length;
            for (int i = 0; i < remainigReoplacementCount; i++)
            {
                allPathParts[replacementParts.Length + i] = pathInitialParts[pathToReplaceParts.Length + i];
            }

            // after all arrays are combined
            // rebuild the path with \
            StringBuilder path = new StringBuilder();
            path.Append(allPathParts[0]);
            // The UNC marker already ends in a backslash, so no separator follows it. A drive part
            // gets one, so a lone "C:" becomes "C:\".
            if (allPathParts[0] != (PathHelper.NetworkStartPath))
            {
                path.Append("\\");
            }

            for (int i = 1; i < allPathParts.Length; i++)
            {
                path.Append(allPathParts[i]);
                if (i < allPathParts.Length - 1)
                {
                    path.Append("\\");
                }
            }

            return path.ToString();
        }

        public static string[] GetPathComponents(string path)
        {
            if (string.IsNullOrEmpty(path))
            {
                return null;
            }

            // check if the path is an UNC and starts with \\ (network paths with o withoput share
            bool isNetworkPath = false;
            // The network test runs before slashes are normalised, so only a leading "\\" marks a
            // UNC path. "//srv/x" splits into [srv, x] with no marker.
            if (path.StartsWith(PathHelper.NetworkStartPath))
            {
                isNetworkPath = true;
            }
            path = path.Replace('\\', '/');
            // Empty entries are dropped, so doubled or trailing separators vanish: "C:\a\\b\"
            // gives [C:, a, b]. The UNC prefix is lost here and re-added below as its own first
            // component.
            string[] pathPathParts = path.Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
            if (pathPathParts == null || (pathPathParts.Length == 0))
            {
                if (isNetworkPath)
                {
                    // the network path goes to the network root
                    // so only \\ must be added, since we are not able to 
                    // scan the network root or to get all network roots
                    return new string[] {PathHelper.NetworkStartPath};
                }
                else
                {
                    return null;
                }
            }

            // if the network path has some more path parts, add the \\
            // and then the others
            if (isNetworkPath)
            {
                // add the \\ and the real path
                string[] tempPathParts = new string[pathPathParts.Length + 1];
                tempPathParts[0] = NetworkStartPath;
                for (int i = 1; i < pathPathParts.Length + 1; i++)
                {
                    tempPathParts[i] = pathPathParts[i - 1];
                }

                return tempPathParts;
            }
            else
            {
                return pathPathParts;
            }
        }

        public static bool ArePathsEqual(string path1, string path2)
        {
            // Two null or empty paths count as equal. Components are compared case-sensitively
            // without resolving "..", so "C:/a/" equals "C:\a".
            string[] path1Parts = GetPathComponents(path1);
            string[] path2Parts = GetPathComponents(path2);

            if (path1Parts == null && path2Parts == null)
            {
                return true;
            }

            if (path1Parts == null || path2Parts == null)
            {
                return false;
            }

            if (path1Parts.Length != path2Parts.Length)
            {
                return false;
            }

            for (int i = 0; i < path1Parts.Length; i++)
            {
                if (path1Parts[i] != path2Parts[i])
                {
                    return false;
                }
            }

            return true;
        }

        public static string GetLastComponent(string path)
        {
            string[] pathParts = GetPathComponents(path);
            if (pathParts == null || pathParts.Length == 0)
            {
                // this is a special path and so there is no last component
                return "";
            }

            return pathParts[pathParts.Length - 1];
        }

        public static string GetLastTwoComponents(string path)
        {
            string[] pathParts = GetPathComponents(path);
            if (pathParts == null || pathParts.Length == 0)
            {
                // this is a special path and so there is no last component
                return "";
            }

            if (pathParts.Length == 1)
            {
                return pathParts[0];
            }

            // Always joined with '/', whatever separator the input used: "\\srv\share\f" gives
            // "share/f".
            return pathParts[pathParts.Length - 2] + "/" + pathParts[pathParts.Length - 1];
        }

        public static string RemoveLastComponent(string path)
        {
            string[] pathParts = GetPathComponents(path);

            string returntPath = "";
            for (int i = 0; pathParts != null && i < pathParts.Length - 1; i++)
            {
                string pathPart = pathParts[i];
                // Path.Combine("C:", "a") gives the drive-relative "C:a", so a drive part needs
                // its backslash first. Example: "C:\a\b.txt" gives "C:\a". A single component
                // gives "".
                if (pathPart.EndsWith(":"))
                {
                    pathPart = pathPart + "\\";
                }

                returntPath = System.IO.Path.Combine(returntPath, pathPart);
            }

            return returntPath;
        }

        public static int CompareFiles(string file1Path, string file2Path)
        {
            try
            {
                var finfo1 = new System.IO.FileInfo(file1Path);
                var finfo2 = new System.IO.FileInfo(file2Path);

                // check if sizes are equal
                if (finfo1.Length != finfo2.Length) return 0;

                byte[] file1Data = File.ReadAllBytes(file1Path);
                byte[] file2Data = File.ReadAllBytes(file2Path);

                // check if arrays are of the same length (should be)                
                if (file1Data.Length != file2Data.Length) return 0;

                // loop through all bytes
                for (int i = 0; i <= file2Data.Length - 1; i++)
                {
                    // check if bytes are equal
                    if (file1Data[i] != file2Data[i]) return 0;
                }
                // if all is equal, return 1
                return 1;
            }
            catch (Exception)
            {
                return -1;
            }

        }

        public static bool IsValidAbsolutePath(string path)
        {
            if (string.IsNullOrEmpty(path))
            {
                return false;
            }

            // Accepts a drive letter with colon or a leading backslash. This must be followed by a
            // lone backslash or by backslash-led segments that contain none of / : * ? < > " |.
            // "C:" alone and "C:\a/b" do not match.
            Regex regex = new Regex(@"^(([a-zA-Z]\:)|(\\))(\\{1}|((\\{1})[^\\]([^/:*?<>""|]*))+)$");
            return regex.IsMatch(path);
        }

        public static void CopyAllFilesFromTo(string srcFolder, string destFolder)
        {
            // Does nothing when either folder is missing. Only top-level files are copied, and
            // existing targets are overwritten.
            if(Directory.Exists(srcFolder) && Directory.Exists(destFolder))
            {
                string[] filePaths = Directory.GetFiles(srcFolder);
                foreach(string filePath in filePaths)
                {
                    string fileName = Path.GetFileName(filePath);
                    string newFilePath = Path.Combine(destFolder, fileName);
                    File.Copy(filePath, newFilePath, true);
                }
            }
        }
        
        /// <summary>
        /// GetPathComponents keeps this as one whole component to mark a UNC path.
        /// </summary>
        public static readonly string NetworkStartPath = @"\\";
    }
}
