using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Shell;

namespace OBRITRA
{
    /// <summary>
    /// Folder tree that loads lazily. A folder that reports subfolders gets one empty child node
    /// with a null Tag. That child is a placeholder, and the real children are fetched only when
    /// the node is expanded or selected.
    /// </summary>
    public class ShellTreeView : UserControl
    {
        public class ShellTreeViewEventArgs : TreeViewEventArgs
        {
            public ShellItem SelectedShellItem;

            public ShellTreeViewEventArgs(TreeNode node)
                : base(node)
            {
            }

            public ShellTreeViewEventArgs(TreeNode node, TreeViewAction action)
                : base(node, action)
            {
            }
        }
        public delegate void SelectedItemDelegate(object sender, ShellTreeViewEventArgs e);
        public event SelectedItemDelegate SelectedItem;

        private System.ComponentModel.IContainer components = null;
        private TreeView tvExplorer;

        public ShellTreeView()
        {
            InitializeComponent();

            SetSystemImageList();

            AddDesktop();
        }

        private void SetSystemImageList()
        {
            // set system imagelist
            Win32.SendMessage(tvExplorer.Handle, Win32.TVM_SETIMAGELIST, Win32.TVSIL_NORMAL, (uint)ShellFunctions.GetSystemImageListHandle(true).ToInt32());
        }

        private void AddDesktop()
        {
            ShellItem desk = new ShellItem();

            TreeNode deskNode = new TreeNode();
            deskNode.Text = desk.DisplayName;
            deskNode.ImageIndex = desk.IconIndex;
            deskNode.SelectedImageIndex = desk.IconIndex;
            deskNode.Tag = desk;
            tvExplorer.Nodes.Add(deskNode);
            // The Desktop's children are loaded at once so the root can be expanded before any
            // user action.
            OpenFolder(deskNode);
            deskNode.Expand();
        }

        /// <summary>
        /// retrieve subfolders & insert into the tree
        /// </summary>
        /// <param name="node"></param>
        private void OpenFolder(TreeNode node)
        {
            // flush dummy node(s)
            ShellItem rootitem = (ShellItem)node.Tag;
            List<ShellItem> subItems = rootitem.GetSubFolders();
            // Clearing the children removes the placeholder. Because the children are rebuilt from
            // the fetched list, opening the same folder twice does not add duplicates.
            node.Nodes.Clear();
            TreeNode childnode;
            foreach (ShellItem childitem in subItems)
            {
                childnode = new TreeNode();
                childnode.Text = childitem.DisplayName;
                childnode.ImageIndex = childitem.IconIndex;
                childnode.SelectedImageIndex = childitem.IconIndex;
                childnode.Tag = childitem;
                node.Nodes.Add(childnode);
                // The placeholder gives the node an expand button. A folder whose HasSubFolder is
                // false gets no placeholder, so it can never be expanded here.
                if (childitem.HasSubFolder) // spares some time, but recent disks may don't report this value
                    childnode.Nodes.Add("");
            }
        }

        private void tvExplorer_BeforeExpand(object sender, TreeViewCancelEventArgs e)
        {
            // if it has only one empty child, try to expand
            if (e.Node.Nodes.Count == 1 && e.Node.Nodes[0].Tag == null)
                OpenFolder(e.Node);
        }

        private void tvExplorer_AfterSelect(object sender, TreeViewEventArgs e)
        {
            if (e.Node != null)
                e.Node.EnsureVisible();

            // if selected node is collapsed (or maybe has only one empty node) try to expand
            if (e.Node.Nodes.Count == 1 && e.Node.Nodes[0].Tag == null)
                OpenFolder(e.Node);

            if (SelectedItem != null)
            {
                ShellTreeViewEventArgs se = new ShellTreeViewEventArgs(e.Node, e.Action);
                se.SelectedShellItem = (ShellItem)e.Node.Tag;
                SelectedItem(this, se);
            }
        }

        /// <summary>
        /// search for an item in a node and its direct children
        /// </summary>
        /// <param name="pidl"></param>
        /// <param name="node"></param>
        /// <returns></returns>
        private TreeNode FindFolderInNode(IntPtr pidl, TreeNode node)
        {
            ShellItem item = (ShellItem)node.Tag;

            // The node itself is checked first, so a pidl naming the starting node returns that
            // node.
            if (item.RootShellFolder.CompareIDs(0, pidl, item.PIDL) == 0)
                return node;

            foreach (TreeNode sub in node.Nodes)
            {
                item = (ShellItem)sub.Tag;
                // The null check skips placeholder children.
                if (item != null && item.RootShellFolder.CompareIDs(0, pidl, item.PIDL) == 0)
                    return sub;
            }
            return null;
        }

        /// <summary>
        /// open subfolder under currently selected folder
        /// </summary>
        /// <param name="pidl"></param>
        public void OpenSubfolder(IntPtr pidl)
        {
            if (tvExplorer.SelectedNode == null)
                return;

            TreeNode node = FindFolderInNode(pidl, tvExplorer.SelectedNode); // start with selected node
            if (node != null)
            {
                tvExplorer.SelectedNode = node;
                node.Expand();
            }
        }


        public void SetPath(string path)
        {
            IntPtr pidl;
            uint attr = 0;
            ShellApi.SHParseDisplayName(path, IntPtr.Zero, out pidl, 0, out attr);
            SetPath(pidl);
            Marshal.FreeCoTaskMem(pidl);
        }
        /// <summary>
        /// expand tree view to show selected folder (if applicable) and select it
        /// if not found op tree, show desktop folder
        /// </summary>
        /// <param name="pidl"></param>
        public void SetPath(IntPtr pidl)
        {
            TreeNode foundNode;
            TreeNode node = tvExplorer.Nodes[0];

			// This builds the ancestor chain root first. For Desktop\C:\Data the list is [Desktop,
			// C:, C:\Data]. Each entry is a clone because ILRemoveLastID shortens in place the
			// list it is given, here a working clone, so the caller's pidl is left whole.
			List<IntPtr> pathList = new List<IntPtr>();
            pathList.Add(ShellApi.ILClone(pidl));
            tvExplorer.BeginUpdate();
            IntPtr parent = ShellApi.ILClone(pidl);
            while (ShellApi.ILRemoveLastID(parent))
            {
                pathList.Insert(0, ShellApi.ILClone(parent));
            }
            Marshal.FreeCoTaskMem(parent);

			foreach (IntPtr folder in pathList)
			{
                // Each level is searched only under the previous match. Expand loads that node's
                // children, which the next level's search needs.
                foundNode = FindFolderInNode(folder, node);
				// A level that is not found leaves node unchanged, so the deepest match is
				// selected. If nothing matches, Desktop is selected.
				if (foundNode != null)
				{
                    node = foundNode;
                    node.Expand();
				}
			}

            // The clones are needed only for matching. Nodes keep their own ShellItems.
            foreach (IntPtr folder in pathList)
            {
                Marshal.FreeCoTaskMem(folder);
            }
            tvExplorer.SelectedNode = node;
            tvExplorer.EndUpdate();
            node.EnsureVisible();
        }

        /// <summary>
        /// move to parent folder (or desktop folder)
        /// </summary>
        public void OneLevelUp()
        {
            // The Desktop node has no parent, so at the top level this does nothing.
            if (tvExplorer.SelectedNode != null && tvExplorer.SelectedNode.Parent != null)
                tvExplorer.SelectedNode = tvExplorer.SelectedNode.Parent;
        }

        /// <summary>
        /// returns currently selected folder with full path. In the case of Virtual Folders, returns special description.
        /// returns null if no folder is selected.
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        public ShellItem SelectedShellItem
        {
            get
            {
                if (tvExplorer.SelectedNode != null)
                {
                    return (ShellItem)tvExplorer.SelectedNode.Tag;
                }
                return null;
            }
        }

        private void ShellTreeView_Load(object sender, EventArgs e)
        {
            SetSystemImageList();
        }

        private void ShellTreeView_VisibleChanged(object sender, EventArgs e)
        {
            // SetWindowTheme returns 0 on success. The Explorer theme draws its own expanders, so
            // tree lines are turned off only in that case.
            if (Win32.SetWindowTheme(tvExplorer.Handle, "Explorer", null) == 0)
                tvExplorer.ShowLines = false;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.tvExplorer = new System.Windows.Forms.TreeView();
            this.SuspendLayout();
            // 
            // tvExplorer
            // 
            this.tvExplorer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tvExplorer.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tvExplorer.HideSelection = false;
            this.tvExplorer.ItemHeight = 19;
            this.tvExplorer.Location = new System.Drawing.Point(0, 0);
            this.tvExplorer.Name = "tvExplorer";
            this.tvExplorer.Size = new System.Drawing.Size(281, 299);
            this.tvExplorer.TabIndex = 0;
            this.tvExplorer.BeforeExpand += new System.Windows.Forms.TreeViewCancelEventHandler(this.tvExplorer_BeforeExpand);
            this.tvExplorer.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.tvExplorer_AfterSelect);
            // 
            // ShellTreeView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tvExplorer);
            this.Name = "ShellTreeView";
            this.Size = new System.Drawing.Size(281, 299);
            this.Load += new System.EventHandler(this.ShellTreeView_Load);
            this.VisibleChanged += new System.EventHandler(this.ShellTreeView_VisibleChanged);
            this.ResumeLayout(false);
        }
    }
}
