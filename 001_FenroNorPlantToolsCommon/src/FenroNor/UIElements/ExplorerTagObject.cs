/*
 * Pairs a tree-node kind with an arbitrary payload so that both can sit in a TreeNode's Tag;
 * NodeSorter reads the kind to put folders ahead of files.
 */
namespace FenroNor.UIElements
{
    public class ExplorerTagObject
    {
        private TreeNodeExplorerType m_explorerType;
        private object m_tag;

        public ExplorerTagObject(TreeNodeExplorerType explorerType, object tag = null)
        {
            m_explorerType = explorerType;
            m_tag = tag;
        }

        public TreeNodeExplorerType ExplorerType
        {
            get => m_explorerType;
            set { m_explorerType = value; }
        }

        public object Tag
        {
            get => m_tag;
            set { m_tag = value; }
        }
    }
}
