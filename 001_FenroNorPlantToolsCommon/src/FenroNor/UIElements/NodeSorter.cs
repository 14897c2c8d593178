/*
 * Orders pairs of TreeNodes. Compare can first group nodes by the ExplorerTagObject kind in their
 * Tag. It then compares their text, upper-cased when case is ignored, either as plain strings or
 * naturally, where the text is split into digit and non-digit runs so that numbers compare by
 * value. Split results are cached per string in a dictionary that lives until Dispose clears it.
 * The descending flag flips the text comparison but never the folder grouping.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace FenroNor.UIElements
{
    /// <summary>
    /// Class which implements the IComparer interface.
    /// </summary>
    public class NodeSorter : IComparer
    {
        private bool m_isSortFolderFirst = true;
        private bool m_isSortNatural = true;
        private bool m_isSortDescending = true;
        private bool m_isSortIgnoreCase = true;

        public bool SortFolderFirst { get => m_isSortFolderFirst; set => m_isSortFolderFirst = value; }
        public bool SortNatural { get => m_isSortNatural; set => m_isSortNatural = value; }
        public bool SortDescending { get => m_isSortDescending; set => m_isSortDescending = value; }
        public bool SortIgnoreCase { get => m_isSortIgnoreCase; set => m_isSortIgnoreCase = value; }

        private Dictionary<string, string[]> table = new Dictionary<string, string[]>();

        /// <summary>
        /// The constructor overrides all four field defaults, and isAscending is stored inverted as
        /// the descending flag.
        /// </summary>
        public NodeSorter(bool isFolderFirst, bool isSortNatural, bool isAscending, bool ignoreCase)
        {
            m_isSortFolderFirst = isFolderFirst;
            m_isSortNatural = isSortNatural;
            m_isSortDescending = !isAscending;
            m_isSortIgnoreCase = ignoreCase;
        }

        /// <summary>
        /// Call CompareTo on the strings.
        /// </summary>
        public int Compare(Object firstObject, Object secondObject)
        {
            TreeNode firstNode = firstObject as TreeNode;
            TreeNode secondNode = secondObject as TreeNode;

            if (m_isSortFolderFirst)
            {
                int folderCompare = FolderCompare(firstNode, secondNode);
                if (folderCompare != 0)
                    return folderCompare;
            }

            // Upper-casing both texts gives case-insensitive ordering; the upper-cased form is
            // also the key SortNaturalCompare caches under.
            string firstString = m_isSortIgnoreCase ? firstNode.Text.ToUpper() : firstNode.Text;
            string secondString = m_isSortIgnoreCase ? secondNode.Text.ToUpper() : secondNode.Text;

            if (m_isSortNatural)
            {
                return SortNaturalCompare(firstString, secondString);
            }
            else
            {
                int returnValue = firstString.CompareTo(secondString);
                return (m_isSortDescending ? -returnValue : returnValue);
            }
        }

        /// <summary>
        /// When both nodes are tagged, folders sort before files. A node without an
        /// ExplorerTagObject sorts after a tagged folder and before a tagged file, so untagged
        /// nodes fall between the two groups; every other pairing returns 0 and leaves the order to
        /// the text.
        /// </summary>
        private int FolderCompare(TreeNode firstNode, TreeNode secondNode)
        {
            ExplorerTagObject firstTagObject = firstNode.Tag as ExplorerTagObject;
            ExplorerTagObject secondTagObject = secondNode.Tag as ExplorerTagObject;
            if (firstTagObject != null && secondTagObject != null)
            {
                if (firstTagObject.ExplorerType == TreeNodeExplorerType.File
                    && secondTagObject.ExplorerType == TreeNodeExplorerType.Folder)
                    return 1;

                if (firstTagObject.ExplorerType == TreeNodeExplorerType.Folder
                    && secondTagObject.ExplorerType == TreeNodeExplorerType.File)
                    return -1;
            }
            else if (firstTagObject == null && secondTagObject != null)
            {
                if (secondTagObject.ExplorerType == TreeNodeExplorerType.Folder)
                    return 1;

                if (secondTagObject.ExplorerType == TreeNodeExplorerType.File)
                    return -1;
            }
            else if (firstTagObject != null && secondTagObject == null)
            {
                if (firstTagObject.ExplorerType == TreeNodeExplorerType.Folder)
                    return -1;

                if (firstTagObject.ExplorerType == TreeNodeExplorerType.File)
                    return 1;
            }
            return 0;
        }

        private int SortNaturalCompare(String firstString, String secondString)
        {
            // Identical strings return 0 before any splitting or caching happens.
            if (firstString == secondString)
                return 0;

            String[] firstParts;
            if (!table.TryGetValue(firstString, out firstParts))
            {
                // Spaces are removed, then the capturing group makes Regex.Split keep the digit
                // runs: "File10" becomes ["File", "10", ""] and "10a" becomes ["", "10", "a"].
                firstParts = Regex.Split(firstString.Replace(" ", ""), "([0-9]+)");
                table.Add(firstString, firstParts);
            }

            String[] secondParts;
            if (!table.TryGetValue(secondString, out secondParts))
            {
                secondParts = Regex.Split(secondString.Replace(" ", ""), "([0-9]+)");
                table.Add(secondString, secondParts);
            }

            int returnValue;
            // Parts are compared position by position and the first differing pair decides; for
            // "File9" against "File10" that is index 1, where 9 < 10 gives -1, so File9 comes
            // first when ascending.
            for (int i = 0; i < firstParts.Length && i < secondParts.Length; i++)
            {
                if (firstParts[i] != secondParts[i])
                {
                    returnValue = SortNaturalComparePart(firstParts[i], secondParts[i]);
                    return (m_isSortDescending ? -returnValue : returnValue);
                }
            }

            // one is longer at this point.
            if (secondParts.Length > firstParts.Length)
                returnValue = 1;
            else if (firstParts.Length > secondParts.Length)
                returnValue = -1;
            else
                returnValue = 0;

            // When all shared parts match, the string with more parts takes the earlier place
            // before reversal: "a1" splits into three parts against the single part of "a", so "a"
            // compared with "a1" returns 1. Equal part counts give 0, as for "a b" against "ab"
            // once spaces are removed.
            return (m_isSortDescending ? -returnValue : returnValue);
        }

        /// <summary>
        /// Both parts must parse as Int32 to compare by value; otherwise, including digit runs too
        /// long for Int32, they compare as strings with culture-sensitive CompareTo.
        /// </summary>
        private static int SortNaturalComparePart(String firstString, String secondString)
        {
            int firstValue;
            if (!Int32.TryParse(firstString, out firstValue))
            {
                // Not a number.
                return firstString.CompareTo(secondString);
            }

            int secondValue;
            if (!Int32.TryParse(secondString, out secondValue))
            {
                // Not a number.
                return firstString.CompareTo(secondString);
            }

            return firstValue.CompareTo(secondValue);
        }

        /// <summary>
        /// Clears the split cache and drops the dictionary.
        /// </summary>
        public void Dispose()
        {
            table.Clear();
            table = null;
        }
    }
}
