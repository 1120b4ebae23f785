/*
 * Shows the computer's drives and folders as a tree filled on demand, with three-state check boxes
 * drawn from a native state image list. The constructor installs the check box images and builds a
 * root with one child per drive, each holding a dummy child; expanding a node replaces its dummy
 * with its real subfolders. A mouse-up on a check box, or Space on the selected node, toggles that
 * node, pushes the new state down its whole subtree and recomputes every ancestor as checked,
 * unchecked or indeterminate. CheckedNodes walks these states and returns the paths of the topmost
 * checked folders.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Drawing;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using FSTreeView.Properties;

namespace FSTreeView
{
    [SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
    public sealed class FSTreeView : TreeView
    {
        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        private FSTreeNode rootNode = null;

        private readonly ImageList folderIcons = null;
        /// <summary>
        /// Maps a shell system icon index to that icon's position in folderIcons, so each distinct
        /// icon is added only once.
        /// </summary>
        private readonly Dictionary<int, int> folderIconIndexes = new Dictionary<int, int>();
        private readonly ImageList checkBoxImages = null;
        /// <summary>
        /// Shared by every CheckedNodes call; cleared and refilled each time.
        /// </summary>
        private readonly List<String> checkedNodes = new List<String>();

        public FSTreeView()
            : base()
        {
            // In the designer the constructor stops here, leaving both image lists null and the
            // tree empty.
            if (IsDesignMode()) { return; }

            DoubleBuffered = true;

            folderIcons = new ImageList();
            folderIcons.ColorDepth = ColorDepth.Depth32Bit;

            checkBoxImages = new ImageList();
            checkBoxImages.Images.Add(Resources.Checked0);
            checkBoxImages.Images.Add(Resources.Checked1);
            checkBoxImages.Images.Add(Resources.Checked2);
            checkBoxImages.Images.Add(Resources.Checked3);

            // Reading Handle creates the native window, which has to exist before InitializeTree
            // because setting a node's State sends messages to it; the state image list is
            // installed first so that written states have images to show.
            UnsafeNativeMethods.SendMessage(Handle, SafeNativeMethods.TVM_SETIMAGELIST,
                SafeNativeMethods.TVSIL_STATE, checkBoxImages.Handle);

            InitializeTree();
        }

        public IList<String> CheckedNodes
        {
            get
            {
                // The returned read-only wrapper views this same list, so a later read of
                // CheckedNodes changes a list handed out earlier.
                checkedNodes.Clear();
                foreach (FSTreeNode node in rootNode.Nodes)
                {
                    AddCheckedNodesToListRecursively(node);
                }
                return checkedNodes.AsReadOnly();
            }
        }

        /// <summary>
        /// A Checked node adds its own path and its subtree is not visited; an Indeterminate node
        /// is descended into; Unchecked and None add nothing. Example: D: Indeterminate with Docs
        /// Checked and Temp Unchecked yields only the path of Docs.
        /// </summary>
        private void AddCheckedNodesToListRecursively(FSTreeNode node)
        {
            switch (node.State)
            {
                case FSTreeState.Checked:
                    checkedNodes.Add(node.FullName);
                    break;
                case FSTreeState.Indeterminate:
                    foreach (FSTreeNode childNode in node.Nodes)
                    {
                        AddCheckedNodesToListRecursively(childNode);
                    }
                    break;
                default:
                    break;
            }
        }

        private new FSTreeNode SelectedNode
        {
            get
            {
                return (FSTreeNode)base.SelectedNode;
            }
            set
            {
                base.SelectedNode = value;
            }
        }

        private new FSTreeNodeCollection Nodes
        {
            get
            {
                return new FSTreeNodeCollection(base.Nodes);
            }
        }

        private bool IsDesignMode()
        {
            // In Microsoft Visual Studio 2005 Service Pack 1 (which has .NET Framework 2.0),
            // the Site property is null when a form is first loaded. The IsDesignMode property
            // returns correct result when it's called somewhere later in the life of a Form.
            // At the constructor stage, the call stack is searched for a designer host instead.

            if (Site != null) { return Site.DesignMode; }

            // Frames from index 4 up to, but not including, the last one are examined for a method
            // declared on a type that implements IDesignerHost.
            StackTrace trace = new StackTrace();
            int frameCount = trace.FrameCount - 1;

            for (int i = 4; i < frameCount; i++)
            {
                Type type = trace.GetFrame(i).GetMethod().DeclaringType;
                if ((typeof(IDesignerHost).IsAssignableFrom(type)))
                {
                    return true;
                }
            }

            return false;
        }

        private void InitializeTree()
        {
            BeginUpdate();
            ImageList = folderIcons;

            String myComputer = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer);
            int imageIndex = GetImageIndexFor(myComputer);
            // The root shows the machine name and carries the MyComputer special folder as its
            // path.
            rootNode = new FSTreeNode(Environment.MachineName, myComputer, FSTreeType.Root, imageIndex);

            Nodes.Add(rootNode);
            // State is set only after Nodes.Add because the setter needs the node to belong to
            // this tree; None gives the root no check box and stops the upward recalculation
            // there.
            rootNode.State = FSTreeState.None;

            foreach (DriveInfo driveInfo in DriveInfo.GetDrives())
            {
                String fullName = driveInfo.RootDirectory.FullName;
                // The label is the drive name's first two characters, so "C:\" becomes "C:"; a
                // shorter name is used whole.
                FSTreeNode node = new FSTreeNode(driveInfo.Name.Substring(0, Math.Min(2, driveInfo.Name.Length)), fullName,
                    FSTreeType.Directory, GetImageIndexFor(fullName));
                // The dummy child makes the drive expandable before any of its folders are read.
                node.Nodes.Add(new FSTreeNode());
                rootNode.Nodes.Add(node);
                node.State = FSTreeState.Unchecked;
            }

            EndUpdate();
            // Expanding after EndUpdate shows the drive list at once; OnBeforeExpand returns early
            // for the root, so nothing is enumerated here.
            rootNode.Expand();
        }

        /// <summary>
        /// Runs from OnBeforeExpand only while the node's first child is still the dummy.
        /// </summary>
        private void EnumerateDirectory(FSTreeNode parent)
        {
            DirectoryInfo parentInfo = new DirectoryInfo(parent.FullName);

            // Remove the dummy node.
            parent.Nodes[0].Remove();

            // The dummy is already gone, so after a failure the node is not enumerated again: any
            // exception ends the loop silently and keeps the folders added so far. For example, a
            // directory whose listing cannot be read ends up with no children.
            try
            {
                foreach (DirectoryInfo info in parentInfo.GetDirectories())
                {
                    FSTreeNode node = new FSTreeNode(info.Name, info.FullName, FSTreeType.Directory,
                        GetImageIndexFor(info.FullName));

                    node.Nodes.Add(new FSTreeNode());

                    parent.Nodes.Add(node);

                    // New children copy the parent's state, so folders under a checked folder show
                    // as checked; the state is set after Add because the setter requires the node
                    // to be in the tree.
                    node.State = parent.State;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns the position in folderIcons of the shell's small icon for path, or 0 when no
        /// icon is obtained.
        /// </summary>
        private int GetImageIndexFor(String path)
        {
            // Mono outside Windows has no shell32: folders get no icons.
            if (Environment.OSVersion.Platform == PlatformID.Unix) { return 0; }

            SafeNativeMethods.SHFILEINFO info = new SafeNativeMethods.SHFILEINFO();

            UnsafeNativeMethods.SHGetFileInfo(path, 0, ref info, (uint)Marshal.SizeOf(info),
                SafeNativeMethods.SHGFI_SMALLICON | SafeNativeMethods.SHGFI_ICON);

            if (info.hIcon == IntPtr.Zero) { return 0; }

            // The image list keeps its own copy of the icon, so the shell's handle is destroyed.
            // Folders with the same system icon share one image.
            int index;
            // Example: for two folders whose shell icon index is 3, the first adds an image and
            // records its position under key 3, and the second reuses that position.
            if (!folderIconIndexes.TryGetValue(info.iIcon, out index))
            {
                folderIcons.Images.Add(Icon.FromHandle(info.hIcon));
                index = folderIcons.Images.Count - 1;
                folderIconIndexes.Add(info.iIcon, index);
            }
            UnsafeNativeMethods.DestroyIcon(info.hIcon);

            return index;
        }

        /// <summary>
        /// Writes state to node and to every descendant already in the tree, dummy placeholders
        /// included; a null node is ignored.
        /// </summary>
        private static void SetTreeNodeAndChildrenStateRecursively(FSTreeNode node, FSTreeState state)
        {
            if (node == null) { return; }

            node.State = state;

            foreach (FSTreeNode child in node.Nodes)
            {
                SetTreeNodeAndChildrenStateRecursively(child, state);
            }
        }

        /// <summary>
        /// Recomputes node from its children and repeats for each ancestor, stopping at null or at
        /// a node in state None, which is the root.
        /// </summary>
        private static void SetParentTreeNodeStateRecursively(FSTreeNode node)
        {
            if (node == null || node.State == FSTreeState.None) { return; }

            bool allChildrenUnchecked = true;
            bool allChildrenChecked = true;
            foreach (FSTreeNode child in node.Nodes)
            {
                switch (child.State)
                {
                    case FSTreeState.Unchecked:
                        allChildrenChecked = false;
                        break;
                    case FSTreeState.Checked:
                        allChildrenUnchecked = false;
                        break;
                    case FSTreeState.Indeterminate:
                        allChildrenUnchecked = false;
                        allChildrenChecked = false;
                        break;
                    default:
                        break;
                }

                // Once both flags are false the result must be Indeterminate, so the remaining
                // children need not be read.
                if (allChildrenChecked == false && allChildrenUnchecked == false)
                {
                    break;
                }
            }

            // Example: children Checked, Checked, Unchecked clear allChildrenUnchecked on the
            // first child and allChildrenChecked on the third, giving Indeterminate; children in
            // state None affect neither flag.
            if (allChildrenChecked)
            {
                node.State = FSTreeState.Checked;
            }
            else if (allChildrenUnchecked)
            {
                node.State = FSTreeState.Unchecked;
            }
            else
            {
                node.State = FSTreeState.Indeterminate;
            }

            SetParentTreeNodeStateRecursively(node.Parent);
        }

        /// <summary>
        /// Unchecked becomes Checked; Checked and Indeterminate both become Unchecked; None, the
        /// root, is left alone. The subtree is set first so that the parent recalculation sees the
        /// child's new state.
        /// </summary>
        private void ToggleNodeState(FSTreeNode node)
        {
            BeginUpdate();
            switch (node.State)
            {
                case FSTreeState.Unchecked:
                    SetTreeNodeAndChildrenStateRecursively(node, FSTreeState.Checked);
                    SetParentTreeNodeStateRecursively(node.Parent);
                    break;
                case FSTreeState.Indeterminate:
                case FSTreeState.Checked:
                    SetTreeNodeAndChildrenStateRecursively(node, FSTreeState.Unchecked);
                    SetParentTreeNodeStateRecursively(node.Parent);
                    break;
                default:
                    break;
            }
            EndUpdate();
        }

        private FSTreeNode GetNodeHitAtCheckBoxByScreenPosition(int x, int y)
        {
            Point clientPoint = PointToClient(new Point(x, y));
            return GetNodeHitAtCheckBoxByClientPosition(clientPoint.X, clientPoint.Y);
        }

        /// <summary>
        /// Returns a node only when the point lies on an item's state image, its check box; a point
        /// on the text, the indent or empty space yields null.
        /// </summary>
        private FSTreeNode GetNodeHitAtCheckBoxByClientPosition(int x, int y)
        {
            SafeNativeMethods.TVHITTESTINFO info;
            info = new SafeNativeMethods.TVHITTESTINFO();

            info.pt.X = x;
            info.pt.Y = y;

            // TVM_HITTEST fills info.flags and returns the hit item's handle, or zero when no item
            // is there.
            IntPtr node = UnsafeNativeMethods.SendMessage(Handle, SafeNativeMethods.TVM_HITTEST, 0, ref info);
            if (node == IntPtr.Zero || (info.flags & SafeNativeMethods.TVHT_ONITEMSTATEICON) == 0)
            {
                return null;
            }
            return FSTreeNode.FromHandle(this, node);
        }

        /// <summary>
        /// The root can never be collapsed; for other nodes the collapse is cancelled while the
        /// mouse is over a check box, so clicking a check box only toggles its state.
        /// </summary>
        protected override void OnBeforeCollapse(TreeViewCancelEventArgs e)
        {
            FSTreeNode node = (FSTreeNode)e.Node;

            if (node.NodeType == FSTreeType.Root)
            {
                e.Cancel = true;
                return;
            }

            if (GetNodeHitAtCheckBoxByScreenPosition(Control.MousePosition.X, Control.MousePosition.Y) != null)
            {
                e.Cancel = true;
            }
        }

        protected override void OnBeforeExpand(TreeViewCancelEventArgs e)
        {
            base.OnBeforeExpand(e);

            FSTreeNode node = (FSTreeNode)e.Node;

            // The root is filled by InitializeTree, so its expansion is never cancelled or
            // enumerated.
            if (node.NodeType == FSTreeType.Root) { return; }

            if (GetNodeHitAtCheckBoxByScreenPosition(MousePosition.X, MousePosition.Y) != null)
            {
                e.Cancel = true;
            }

            // Only a node whose first child is still the dummy is enumerated, so each folder is
            // read once.
            if (node.Nodes.Count == 0 || node.Nodes[0].NodeType != FSTreeType.Dummy) { return; }

            // The wait cursor is shown and painting is suspended while subfolders are read.
            Cursor = Cursors.WaitCursor;
            BeginUpdate();
            EnumerateDirectory(node);
            EndUpdate();
            Cursor = Cursors.Default;
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);

            // The check for hit-testing in OnMouseClick method will fail (either of NodeMouseClick event when
            // raised, SelectedNode property) if the node is expanded by clicking on the Check Box. This is why,
            // hit-testing is done here before the SelectedNode property is set to FSTreeNode.
            FSTreeNode node = GetNodeHitAtCheckBoxByClientPosition(e.X, e.Y);
            // Clicks anywhere other than a check box get only the base behavior.
            if (node != null)
            {
                ToggleNodeState(node);
            }
        }

        protected override void OnKeyUp(KeyEventArgs e)
        {
            base.OnKeyUp(e);

            // Space toggles the selected node; for the root, in state None, ToggleNodeState
            // changes nothing.
            if (e.KeyCode == Keys.Space && SelectedNode != null)
            {
                ToggleNodeState(SelectedNode);
            }
        }
    }
}
