/*
 * Wraps a tree node with a file system path, a node kind and a check state that is pushed into the
 * native tree control. Setting State stores the value and then sends TVM_SETITEM to write it into
 * the item's state-image bits, so the node must already belong to a tree whose handle exists.
 * Nodes and Parent hand back the same underlying nodes, typed as FSTreeNode.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Forms;

namespace FSTreeView
{
    [SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
    internal sealed class FSTreeNode : TreeNode
    {
        private readonly FSTreeType nodeType;
        private readonly String fullName = DummyNodeName;

        private const String DummyNodeName = "DummyNode";

        private FSTreeState nodeState = FSTreeState.Unchecked;

        /// <summary>
        /// Placeholder child put under an unexpanded directory so the tree shows an expand button;
        /// its FullName stays DummyNodeName and its kind stays the default, Dummy.
        /// </summary>
        public FSTreeNode()
        {
            Text = DummyNodeName;
        }

        public FSTreeNode(String text, String fullName, FSTreeType type, int imageIndex)
            : base(text)
        {
            this.fullName = fullName;
            nodeType = type;
            ImageIndex = imageIndex;
            SelectedImageIndex = imageIndex;
        }

        /// <summary>
        /// Each call builds a new wrapper over base.Nodes, so it holds no state and every change
        /// goes straight to the underlying collection.
        /// </summary>
        public new FSTreeNodeCollection Nodes
        {
            get
            {
                return new FSTreeNodeCollection(base.Nodes);
            }
        }

        public new FSTreeNode Parent
        {
            get
            {
                return (FSTreeNode)base.Parent;
            }
        }

        public String FullName
        {
            get
            {
                return fullName;
            }
        }

        public FSTreeType NodeType
        {
            get
            {
                return nodeType;
            }
        }

        public FSTreeState State
        {
            get
            {
                return nodeState;
            }
            set
            {
                nodeState = value;
                // The field is already updated when this check runs, so a node outside any tree
                // keeps the new value even though the exception is thrown.
                if (TreeView == null) { throw new InvalidOperationException("TreeView is null"); }
                SetState();
            }
        }

        public static new FSTreeNode FromHandle(FSTreeView tree, IntPtr handle)
        {
            return (FSTreeNode)TreeNode.FromHandle(tree, handle);
        }

        private void SetState()
        {
            SafeNativeMethods.TVITEM tvItem = new SafeNativeMethods.TVITEM();
            tvItem.mask = SafeNativeMethods.TVIF_HANDLE | SafeNativeMethods.TVIF_STATE;
            tvItem.hItem = Handle;
            // Limiting stateMask to the state-image bits leaves selection, expansion and the
            // item's other state bits untouched.
            tvItem.stateMask = SafeNativeMethods.TVIS_STATEIMAGEMASK;
            tvItem.state = (UInt32)nodeState;
            UnsafeNativeMethods.SendMessage(TreeView.Handle, SafeNativeMethods.TVM_SETITEM, 0, ref tvItem);
        }
    }
}
