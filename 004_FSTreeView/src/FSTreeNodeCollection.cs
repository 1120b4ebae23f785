/*
 * Presents a TreeNodeCollection as a list of FSTreeNode, forwarding every operation to the wrapped
 * collection, of which it keeps only a reference. The typed indexer and Add overloads give callers
 * FSTreeNode directly. The explicit IList members accept objects: most act only on FSTreeNode
 * values and quietly ignore anything else, while IList.Add falls back to adding a plain node
 * labelled with the object's text.
 */
using System;
using System.Collections;
using System.Windows.Forms;

namespace FSTreeView
{
    internal sealed class FSTreeNodeCollection : IList
    {
        private readonly TreeNodeCollection nodes;

        public FSTreeNodeCollection(TreeNodeCollection nodes)
        {
            this.nodes = nodes;
        }

        public new FSTreeNode this[int index]
        {
            get
            {
                // The cast throws InvalidCastException when the entry is a plain TreeNode, such as
                // one added through IList.Add with a non-FSTreeNode value.
                return (FSTreeNode)nodes[index];
            }
            set
            {
                nodes[index] = value;
            }
        }

        /// <summary>
        /// Builds the node and appends it at the end, returning the node rather than its index.
        /// </summary>
        public FSTreeNode Add(String text, String fullName, FSTreeType type, int imageIndex)
        {
            FSTreeNode node = new FSTreeNode(text, fullName, type, imageIndex);
            nodes.Add(node);
            return node;
        }

        public int Add(FSTreeNode node)
        {
            return nodes.Add(node);
        }

        public int Count
        {
            get
            {
                return nodes.Count;
            }
        }

        #region IList Members

        int IList.Add(object node)
        {
            if (node == null) { throw new ArgumentNullException("node"); }

            FSTreeNode treeNode = node as FSTreeNode;

            if (treeNode != null)
            {
                return nodes.Add(treeNode);
            }

            // Any other object becomes a plain TreeNode whose text is node.ToString(); its index
            // is looked up afterwards because this Add overload returns the node, not its
            // position.
            TreeNode treeNodeAdded = nodes.Add(node.ToString());

            return nodes.IndexOf(treeNodeAdded);
        }

        void IList.Clear()
        {
            nodes.Clear();
        }

        bool IList.Contains(object node)
        {
            // Values that are not FSTreeNode, null included, are reported as absent.
            FSTreeNode foundNode = node as FSTreeNode;

            return foundNode != null && nodes.Contains(foundNode);
        }

        int IList.IndexOf(object node)
        {
            FSTreeNode foundNode = node as FSTreeNode;

            if (foundNode != null)
            {
                return nodes.IndexOf(foundNode);
            }

            return -1;
        }

        void IList.Insert(int index, object node)
        {
            FSTreeNode foundNode = node as FSTreeNode;

            // Values that are not FSTreeNode, null included, are dropped without an error.
            if (foundNode != null)
            {
                nodes.Insert(index, foundNode);
            }
        }

        bool IList.IsFixedSize
        {
            get
            {
                return false;
            }
        }

        bool IList.IsReadOnly
        {
            get
            {
                return nodes.IsReadOnly;
            }
        }

        void IList.Remove(object node)
        {
            FSTreeNode foundNode = node as FSTreeNode;

            // Removing something that is not an FSTreeNode does nothing.
            if (foundNode != null)
            {
                nodes.Remove(foundNode);
            }
        }

        void IList.RemoveAt(int index)
        {
            // The node detaches itself through its own Remove, which takes it out of this
            // collection; an index out of range throws from the indexer first.
            nodes[index].Remove();
        }

        object IList.this[int index]
        {
            get
            {
                return nodes[index];
            }
            set
            {
                // Null and plain TreeNode values are rejected with ArgumentException.
                if (!(value is FSTreeNode)) { throw new ArgumentException(String.Empty, "value"); }
                nodes[index] = (FSTreeNode)value;
            }
        }

        #endregion

        #region ICollection Members

        void ICollection.CopyTo(Array array, int index)
        {
            nodes.CopyTo(array, index);
        }

        int ICollection.Count
        {
            get 
            {
                return nodes.Count;
            }
        }

        bool ICollection.IsSynchronized
        {
            get 
            {
                return false;
            }
        }

        object ICollection.SyncRoot
        {
            get 
            {
                return this;
            }
        }

        #endregion

        #region IEnumerable Members

        IEnumerator IEnumerable.GetEnumerator()
        {
            // Enumerates the wrapped nodes directly, so callers' foreach loops that declare
            // FSTreeNode cast each entry as they go.
            return nodes.GetEnumerator();
        }

        #endregion
    }
}
