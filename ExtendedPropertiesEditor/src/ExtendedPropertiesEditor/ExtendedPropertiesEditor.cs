/*
 * Main window and shared state of a tree-based editor for SQL Server objects. When the form loads,
 * ExtendedProperties.Initialize runs on a worker thread. It stores the form, builds an SMO Server
 * from the given SqlConnection and adds one server node as the root. Expanding a node that
 * implements IExpandable rebuilds its children on another thread through the form's Invoke,
 * bracketed by DisableTree and EnableTree. Clicking an editable node puts an EditControl for it in
 * the right-hand panel.
 */
using System;
using System.ComponentModel;
using System.Data.SqlClient;
using System.Drawing;
using System.Reflection;
using System.Resources;
using System.Threading;
using System.Windows.Forms;
using ErrorLibrary;
using ExtendedPropertiesEditor.ServerNodes;
using ExtendedPropertiesEditor.ServerNodes.Databases;
using ExtendedPropertiesEditor.ServerNodes.Databases.Files;
using ExtendedPropertiesEditor.ServerNodes.Databases.Programmability;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor
{
    #region EditorForm

    public class EditorForm : Form
    {
        /// <summary>
        /// The connection passed in is shared with each EditControl and with the ExtendedProperties
        /// that fills the tree.
        /// </summary>
        private readonly SqlConnection sqlConnection;
        private readonly ImageList imageList;
        private IContainer components;
        private SplitContainer splitContainer;
        private TreeView tvServers;
        private StatusStrip statusStrip;
        private ToolStripProgressBar statusBarProgress;

        public EditorForm(SqlConnection sqlConnection, ImageList imageList)
        {
            Initializecomponents();

            this.sqlConnection = sqlConnection;
            this.imageList = imageList;

            tvServers.ImageList = this.imageList;
            this.imageList.TransparentColor = Color.Transparent;
        }

        /// <summary>
        /// Replaces the right-hand panel on every click. A node that implements IEditable with
        /// IsEditable true gets a fresh EditControl filled from its SMO name, full name and text,
        /// using this form's connection. Any other node leaves the panel empty.
        /// </summary>
        private void TvServers_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            if (e.Node == null) return;
            var control = e.Node as IEditable;
            if (control != null && control.IsEditable)
            {
                splitContainer.Panel2.Controls.Clear();

                var editControl = new EditControl
                    {
                        SmoName = control.GetSmoName(),
                        SmoFullName = control.GetSmoFullName(),
                        SmoText = control.GetSmoText(),
                        Dock = DockStyle.Fill,
                        Connection = sqlConnection
                    };

                editControl.LoadDescription();

                splitContainer.Panel2.Controls.Add(editControl);
            }
            else
            {
                splitContainer.Panel2.Controls.Clear();
            }

        }

        /// <summary>
        /// Called through Invoke by worker threads while they rebuild nodes: the tree stops taking
        /// input, its layout is suspended, and the status bar shows a running marquee until
        /// EnableTree undoes each step.
        /// </summary>
        public void DisableTree()
        {
            tvServers.Enabled = false;
            tvServers.SuspendLayout();

            statusBarProgress.Style = ProgressBarStyle.Marquee;
        }

        /// <summary>
        /// Undoes DisableTree, resuming layout before turning input back on and returning the
        /// progress bar to its static block style.
        /// </summary>
        public void EnableTree()
        {
            tvServers.ResumeLayout();
            tvServers.Enabled = true;

            statusBarProgress.Style = ProgressBarStyle.Blocks;
        }

        protected override void Dispose(bool disposing)
        {
            // Only the container is disposed here, and only when disposing is true; the controls
            // go through base.Dispose.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region code generate by Designer (debug off)

        private void Initializecomponents()
        {
            var resources = new ComponentResourceManager(typeof(EditorForm));
            splitContainer = new SplitContainer();
            statusStrip = new StatusStrip();
            statusBarProgress = new ToolStripProgressBar();
            tvServers = new TreeView();
            ((ISupportInitialize)(splitContainer)).BeginInit();
            splitContainer.Panel1.SuspendLayout();
            splitContainer.SuspendLayout();
            statusStrip.SuspendLayout();
            SuspendLayout();
            // 
            // splitContainer
            // 
            splitContainer.BackColor = SystemColors.Control;
            splitContainer.Dock = DockStyle.Fill;
            splitContainer.Location = new Point(6, 6);
            splitContainer.Margin = new Padding(2);
            splitContainer.Name = "splitContainer";
            // 
            // splitContainer.Panel1
            // 
            splitContainer.Panel1.Controls.Add(statusStrip);
            splitContainer.Panel1.Controls.Add(tvServers);
            splitContainer.Size = new Size(684, 461);
            splitContainer.SplitterDistance = 228;
            splitContainer.SplitterWidth = 3;
            splitContainer.TabIndex = 7;
            // 
            // statusStrip
            // 
            statusStrip.Items.AddRange(new ToolStripItem[] {
            statusBarProgress});
            statusStrip.Location = new Point(0, 439);
            statusStrip.Name = "statusStrip";
            statusStrip.Size = new Size(228, 22);
            statusStrip.SizingGrip = false;
            statusStrip.TabIndex = 1;
            statusStrip.Text = "statusStrip";
            // 
            // statusBarProgress
            // 
            statusBarProgress.Name = "statusBarProgress";
            statusBarProgress.Size = new Size(100, 16);
            // 
            // tvServers
            // 
            tvServers.BorderStyle = BorderStyle.None;
            tvServers.Dock = DockStyle.Fill;
            tvServers.Location = new Point(0, 0);
            tvServers.Margin = new Padding(0);
            tvServers.Name = "tvServers";
            tvServers.Size = new Size(228, 461);
            tvServers.TabIndex = 0;
            // Any node implementing IExpandable repopulates itself when about to expand; since
            // DynamicExpand starts its own thread, this handler returns at once and the expansion
            // goes ahead.
            tvServers.BeforeExpand += new TreeViewCancelEventHandler((sender, args) =>
                {
                    var expandableNode = args.Node as IExpandable;
                    if (expandableNode != null)
                        expandableNode.DynamicExpand();
                });

            tvServers.NodeMouseClick += new TreeNodeMouseClickEventHandler(TvServers_NodeMouseClick);
            // 
            // EditorForm
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.FromArgb(((int)(((byte)(153)))), ((int)(((byte)(153)))), ((int)(((byte)(153)))));
            ClientSize = new Size(696, 473);
            Controls.Add(splitContainer);
            Icon = (Icon)resources.GetObject("$this.Icon");
            Margin = new Padding(2);
            Name = "EditorForm";
            Padding = new Padding(6);
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Extended Properties Editor";
            // Once the form has loaded, the tree is filled on a new thread. Initialize stores this
            // form as ExtendedProperties.mainForm, which the nodes use for Invoke. The tree has no
            // node to expand until Initialize adds the server node.
            Load += new EventHandler((sender, args) =>
                {

                    var ep = new ExtendedProperties
                        {
                            Connection = sqlConnection
                        };
                    new Thread(() => ep.Initialize(tvServers.Nodes, this)).Start();
                });
            splitContainer.Panel1.ResumeLayout(false);
            splitContainer.Panel1.PerformLayout();
            ((ISupportInitialize)(splitContainer)).EndInit();
            splitContainer.ResumeLayout(false);
            statusStrip.ResumeLayout(false);
            statusStrip.PerformLayout();
            ResumeLayout(false);

        }

        #endregion
    }

    #endregion

    #region class ExtendedProperties
    /// <summary>
    /// Holds what the tree nodes share: the main form for Invoke, the SMO Server built from the
    /// connection, and the lock that serialises expansions.
    /// </summary>
    public class ExtendedProperties
    {
        /// <summary>
        /// Set by Initialize; the node classes cast it to EditorForm and call Invoke on it.
        /// </summary>
        public static Form mainForm;
        private SqlConnection sqlConnection;
        // Create SMO variables
        private ServerConnection _connection;
        /// <summary>
        /// Static so every node can reach it through Server; replaced each time SetConnection runs.
        /// </summary>
        private static Server _server;

        /// <summary>
        /// Declared before the aliases below, so it is initialised first and each alias refers to
        /// this same object.
        /// </summary>
        internal static object Sync = new object();

        /// <summary>
        /// The names under which the node classes take that same lock.
        /// </summary>
        internal static readonly object Lock = Sync, lockObj = Sync, threadLock = Sync, DbLock = Sync, globalObject = Sync, objectDynamicExpand = Sync;

        public SqlConnection Connection { get { return sqlConnection; } set { sqlConnection = value; } }

        /// <summary>
        /// Wraps the stored SqlConnection in an SMO ServerConnection and builds the shared Server
        /// on it, so Connection must be set before this runs.
        /// </summary>
        private void SetConnection()
        {
            _connection = new ServerConnection(sqlConnection);                      
            _server = new Server(_connection);
        }

        public static Server Server { get { return _server; } }
        
        /// <summary>
        /// The form is stored first because every later Invoke, here and in the nodes, goes through
        /// it. The tree is then cleared on the UI thread, the server built, and one ServerNode
        /// added as the root. A null form throws ArgumentNullException, which the catch turns into
        /// the same message box and logged report as a failed connection.
        /// </summary>
        public void Initialize(TreeNodeCollection treeNodeCollection, Form form)
        {
            var nodes = treeNodeCollection;
            try
            {
                if (form == null)
                {
                    throw new ArgumentNullException("form");
                }
                mainForm = form;
                mainForm.Invoke(new MethodInvoker(nodes.Clear));
                SetConnection();
                if (_server == null)
                {
                    return;
                }
                // The node is created on this worker thread but added to the tree on the UI
                // thread.
                var serverNode = new ServerNodes.ServerNode(_server.Urn, _server.Name);

                mainForm.Invoke(new MethodInvoker(() =>
                    {
                        nodes.Add(serverNode);
                    }));
            }
            catch (Exception exception)
            {
                MessageBox.Show("Please connect to at least one server using SQL Server Management Studio and re-open editor.");
                ErrorLogger.LogAndSendFile(exception);
            }
        }
    }

    #endregion
}
