/*
 * Main window of the documentation tool. It builds its controls, fills _imageList for the object
 * tree and the property editor, and wires the server connection control's events. All pages share
 * one content panel, panelPageContent, and _page records which page is showing so handlers can
 * skip re-adding it. The two dirty flags decide whether the options page and the object tree are
 * rebuilt the next time they are shown. Both flags are set when a connection succeeds. FormLoad
 * parses the embedded SQL scripts into Queries, which the background work in the partial class
 * executes.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using DocumenterChm;
using DocumenterHtml;
using DocumenterTypes;
using ErrorLibrary;
using ExtendedPropertiesEditor;
using ObjectSelectorComponent;
using ObjectSelectorComponent.Project;
using ObjectSelectorComponent.TreeView;
using SqlDoc.Properties;
using SqlDocQueries;
using SqlDocQueries.Query.Executors;
using SqlDocQueries.Query.Parsers;
using SqlTools;
using DocumenterDocx;

public sealed partial class MainForm : Form
{
    /// <summary>
    /// Keyed by resource names and shared with ObjectTreeViewControl and EditorForm.
    /// </summary>
    private readonly ImageList _imageList = new ImageList();
    /// <summary>
    /// Singleton holding the selected objects; read by save, project load and the background
    /// documentation run.
    /// </summary>
    private readonly IObjectSelectorStorage _objectSelectorStorage = ObjectSelectorStorage.Instance;
    /// <summary>
    /// Replaced as a whole in FormLoad; executed and cleared around each documentation run.
    /// </summary>
    public QueryList Queries = new QueryList();

    /// <summary>
    /// True after a successful connection and false after a failure; save and project reload check
    /// it.
    /// </summary>
    private bool _connected;
    private readonly ServerConnectionControl _serverConnectionControl;
    private readonly ConnectionSettingsPanel _connectionSettingsPanel;
    private DocumenterOptionsControl _documenterOptionsControl;
    private ObjectTreeViewControl _objectTreeViewControl;
    /// <summary>
    /// Current page in panelPageContent; handlers compare against it to avoid clearing and
    /// re-adding the page already shown.
    /// </summary>
    private ViewKind _page;
    /// <summary>
    /// These two flags mirror the Visible state of the collapsible navigation panels and are
    /// flipped together with it.
    /// </summary>
    private bool _panelSelectObjectsVisible = true;
    private bool _panelConnectionConfigurationVisible = true;
    /// <summary>
    /// When true, the documenter options page is recreated the next time it is opened.
    /// </summary>
    private bool _dataViewDirty;
    /// <summary>
    /// When true, ButtonRefreshClick builds a new object tree instead of reusing the existing one.
    /// </summary>
    private bool _treeDirty;

    private System.ComponentModel.IContainer components = null;
    private System.Windows.Forms.Panel panelNavigation;
    private System.Windows.Forms.Panel panelPageContent;
    private System.Windows.Forms.FlowLayoutPanel panelConnectionConfigurationContent;
    private System.Windows.Forms.Panel panelConnectionConfiguration;
    private System.Windows.Forms.MenuStrip menuStripMain;
    private System.Windows.Forms.ToolStripMenuItem toolStripMenuFile;
    private System.Windows.Forms.ToolStripMenuItem openToolStripMenuItem;
    private System.Windows.Forms.ToolStripMenuItem saveToolStripMenuItem;
    private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
    private System.Windows.Forms.ToolStripMenuItem closeToolStripMenuItem;
    private System.Windows.Forms.ToolStripMenuItem toolStripMenu;
    private System.Windows.Forms.ToolStripMenuItem connectToolStripMenuItem;
    private System.Windows.Forms.ToolStripMenuItem refreshToolStripMenuItem;
    private System.Windows.Forms.ToolStripMenuItem toolStripMenuHelp;
    private System.Windows.Forms.ToolStripMenuItem sQLServerExtendedEventsConfigurationToolStripMenuItem;
    private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
    private System.Windows.Forms.ToolStripMenuItem registerToolStripMenuItem;
    private System.Windows.Forms.Button buttonConnection;
    private System.Windows.Forms.ToolStripContainer toolStripContainer1;
    private System.ComponentModel.BackgroundWorker backgroundWorkerSQLTools;
    private System.Windows.Forms.StatusStrip statusStripMain;
    internal System.Windows.Forms.ToolStripProgressBar ProgressBar;
    private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel;
    private System.Windows.Forms.Button buttonObjects;
    private System.Windows.Forms.Panel panelSelectObjectsConfigurationContent;
    private System.Windows.Forms.Button buttonConfigure;
    private System.Windows.Forms.Button buttonConnect;
    private System.Windows.Forms.Button buttonRefresh;
    private System.Windows.Forms.Button buttonConfigureImageAndText;
    private System.Windows.Forms.Button buttonEditSelectedObject;
    private System.Windows.Forms.Button buttonDeleteObjectConfiguration;

    /// <summary>
    /// InitializeComponent must run first because the rest of the constructor wires and retexts the
    /// controls it creates.
    /// </summary>
    public MainForm(string subTitle)
    {
        InitializeComponent();
        Text = subTitle;
        ErrorLogger.License = VersionReader.ReadVersion(false);
        // Both the delete button and the refresh menu item start a documentation run through
        // EditSqlServerExtEnd.
        buttonDeleteObjectConfiguration.Click += EditSqlServerExtEnd;
        refreshToolStripMenuItem.Click += EditSqlServerExtEnd;
        // Each entry pairs a resource key with an image file path; if a file is missing,
        // Image.FromFile throws and the form is not constructed.
        _imageList.Images.Add(Resources.TreeViewFolder1, Image.FromFile(Resources.AppStartingCursorFile));
        _imageList.Images.Add(Resources.TreeViewVariant1, Image.FromFile(Resources.ArrowCursorFile));
        _imageList.Images.Add(Resources.TreeViewFolder0, Image.FromFile(Resources.AppStartingCursorFile));
        _imageList.Images.Add(Resources.FolderClosedVariant2, Image.FromFile(Resources.AppStartingCursorFile));
        _imageList.Images.Add(Resources.FolderOpenedVariant2, Image.FromFile(Resources.ArrowCursorFile));
        _imageList.Images.Add(Resources.FolderOpenedVariant0, Image.FromFile(Resources.FolderOpenedVariant0_1));
        _imageList.Images.Add(Resources.TreeViewVariant0, Image.FromFile(Resources.TreeViewVariant0_1));
        _imageList.Images.Add(Resources.TreeViewVariant4, Image.FromFile(Resources.TreeViewVariant4_1));
        _imageList.Images.Add(Resources.TableSuperVariant3, Image.FromFile(Resources.TableSuper));
        _imageList.Images.Add(Resources.TableColumn, Image.FromFile(Resources.TableColumn_1));
        _imageList.Images.Add(Resources.ExpressionComputedColumn, Image.FromFile(Resources.ExpressionComputedColumn_1));
        _imageList.Images.Add(Resources.Key, Image.FromFile(Resources.key));
        _imageList.Images.Add(Resources.InformationIcon, Image.FromFile(Resources.InformationIcon_1));
        _imageList.Images.Add(Resources.Check, Image.FromFile(Resources.Check_1));
        _imageList.Images.Add(Resources.Delete, Image.FromFile(Resources.delete));
        _imageList.Images.Add(Resources.Close, Image.FromFile(Resources.Close_1));
        _imageList.Images.Add(Resources.FolderClosedVariant0, Image.FromFile(Resources.FolderClosedVariant0_1));
        _imageList.Images.Add(Resources.PageContentVariant0, Image.FromFile(Resources.PageContentVariant0_1));
        _imageList.Images.Add(Resources.ViewImindexedView, Image.FromFile(Resources.ViewImindexedView_1));
        _imageList.Images.Add(Resources.ExpressionViewMask, Image.FromFile(Resources.ExpressionViewMask_1));
        _imageList.Images.Add(Resources.Table2, Image.FromFile(Resources.Table2_1));
        _imageList.Images.Add(Resources.FolderVariant4, Image.FromFile(Resources.FolderVariant4_1));
        _imageList.Images.Add(Resources.TsqlTableValuedFunction, Image.FromFile(Resources.TsqlTableValuedFunction_1));
        _imageList.Images.Add(Resources.TsqlScalarFunction, Image.FromFile(Resources.TsqlScalarFunction_1));
        _imageList.Images.Add(Resources.TsqlStoredProcedure, Image.FromFile(Resources.TsqlStoredProcedure_1));
        _imageList.Images.Add(Resources.TsqlTableValuedFunctionSystem, Image.FromFile(Resources.TsqlTableValuedFunctionSystem_1));
        _imageList.Images.Add(Resources.TsqlScalarFunctionSystem, Image.FromFile(Resources.TsqlScalarFunctionSystem_1));
        _imageList.Images.Add(Resources.TsqlStoredProcedureSystem, Image.FromFile(Resources.TsqlStoredProcedureSystem_1));
        _imageList.Images.Add(Resources.ObjectExtendedProperty, Image.FromFile(Resources.ObjectExtendedProperty_1));
        _imageList.Images.Add(Resources.Function32, Image.FromFile(Resources.Function32_1));
        _imageList.Images.Add(Resources.TableFunction, Image.FromFile(Resources.TableFunction_1));
        _imageList.Images.Add(Resources.SqlTrigger, Image.FromFile(Resources.SqlTrigger_1));
        _imageList.Images.Add(Resources.TableView, Image.FromFile(Resources.TableView_1));
        _imageList.Images.Add(Resources.SchemaServerWizard, Image.FromFile(Resources.SchemaServerWizard_1));
        _imageList.Images.Add(Resources.Column, Image.FromFile(Resources.Column_1));
        _imageList.Images.Add(Resources.View, Image.FromFile(Resources.View_1));
        _imageList.Images.Add(Resources.Trigger, Image.FromFile(Resources.Trigger_1));
        _imageList.Images.Add(Resources.Column_MssqlColumn, Image.FromFile(Resources.Column_MssqlColumn_1));
        _imageList.Images.Add(Resources.ImageListKey39, Image.FromFile(Resources.ImageListFile39));
        _imageList.Images.Add(Resources.ImageListKey40, Image.FromFile(Resources.ImageListFile40));
        _imageList.Images.Add(Resources.ImageListKey41, Image.FromFile(Resources.ImageListFile41));
        _imageList.Images.Add(Resources.ImageListKey42, Image.FromFile(Resources.ImageListFile42));
        _imageList.Images.Add(Resources.ImageListKey43, Image.FromFile(Resources.ImageListFile43));
        _imageList.Images.Add(Resources.ImageListKey44, Image.FromFile(Resources.ImageListFile44));
        _imageList.Images.Add(Resources.ImageListKey45, Image.FromFile(Resources.ImageListFile45));
        _imageList.Images.Add(Resources.ImageListKey46, Image.FromFile(Resources.Close_1));
        _imageList.Images.Add(Resources.ImageListKey47, Image.FromFile(Resources.ImageListFile47));
        _imageList.Images.Add(Resources.ImageListKey48, Image.FromFile(Resources.ImageListFile48));
        _imageList.Images.Add(Resources.ImageListKey49, Image.FromFile(Resources.ImageListFile49));
        _imageList.Images.Add(Resources.ImageListKey50, Image.FromFile(Resources.ImageListFile50));
        _imageList.Images.Add(Resources.ToolStripMenuFile, Image.FromFile(Resources.ImageListFile51));
        _imageList.Images.Add(Resources.ImageListKey52, Image.FromFile(Resources.ImageListFile52));
        // Menu captions are replaced with resource strings after the designer code has set its
        // own.
        toolStripMenuFile.Text = Resources.ToolStripMenuFile;
        openToolStripMenuItem.Text = Resources.OpenToolStripMenuItem;
        saveToolStripMenuItem.Text = Resources.SaveToolStripMenuItem;
        closeToolStripMenuItem.Text = Resources.CloseToolStripMenuItem;
        toolStripMenu.Text = Resources.ToolStripMenu;
        connectToolStripMenuItem.Text = Resources.ConnectToolStripMenuItem;
        refreshToolStripMenuItem.Text = Resources.RefreshToolStripMenuItem;
        toolStripMenuHelp.Text = Resources.ToolStripMenuHelp;
        sQLServerExtendedEventsConfigurationToolStripMenuItem.Text = Resources.SqlServerExtendedEventsConfigurationToolStripMenuItem;
        registerToolStripMenuItem.Text = Resources.RegisterToolStripMenuItem;
        // Assigned only in the constructor because the field is readonly.
        var serverConnectionControl = new ServerConnectionControl {Dock = DockStyle.Fill};
        _serverConnectionControl = serverConnectionControl;
        // Connecting switches the UI into a busy state. Finished restores the progress bar, and
        // failure records the state. Success marks both pages dirty and re-enables the controls,
        // then opens the object tree, which is rebuilt because the tree flag was just set.
        _serverConnectionControl.AddConnecting(ServerConnectionConnecting);
        _serverConnectionControl.AddConnectionFinished(delegate(object obj, EventArgs eventArgs)
            {
                ProgressBar.Style = ProgressBarStyle.Blocks;
            });
        _serverConnectionControl.AddConnectionFailed(ServerConnectionFailed);
        _serverConnectionControl.AddConnectionSucceeded(delegate(object obj, EventArgs eventArgs)
            {
                SetTreeDirty(true);
                SetDataViewDirty(true);
                toolStripStatusLabel.Text = Resources.InformationConnected;
                refreshToolStripMenuItem.Enabled = true;
                buttonDeleteObjectConfiguration.Enabled = true;
                connectToolStripMenuItem.Enabled = true;
                buttonEditSelectedObject.Enabled = true;
                buttonRefresh.Enabled = true;
                buttonConnect.Enabled = true;
                _connected = true;
                ButtonRefreshClick(null, null);
            });
        // Reads _connectionSettingsPanel when the event fires, so the assignment below is in place
        // for any click after construction.
        _serverConnectionControl.AddOkClicked(delegate(object obj, EventArgs eventArgs)
            {
                if (_page == ViewKind.ConnectionSettings)
                    return;
                panelPageContent.Controls.Clear();
                _page = ViewKind.ConnectionSettings;
                panelPageContent.Controls.Add(_connectionSettingsPanel);
            });
        var connectionSettingsPanel = new ConnectionSettingsPanel { Dock = DockStyle.Fill };
        _connectionSettingsPanel = connectionSettingsPanel;
        buttonConfigure.Click += Connect;
        // Shows the connection page at startup; null arguments mean no wait animation is started.
        Connect(null, null);
    }

    /// <summary>
    /// Disposes the designer container along with the form.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Builds the layout and inline handlers. The two header buttons toggle their panels.
    /// buttonConnect shows the documenter options page and recreates it only when the data view is
    /// dirty. Open loads a project file and hands it to the tree, even when it is null. When
    /// already connected to the project's server and a tree exists, the tree is reinitialized.
    /// Otherwise the project's server goes into the server box and Connect runs with a true flag.
    /// Save needs a connection and at least one stored object.
    /// </summary>
    private void InitializeComponent()
    {
        var resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
        this.panelNavigation = new System.Windows.Forms.Panel();
        this.buttonConnection = new System.Windows.Forms.Button();
        this.panelConnectionConfigurationContent = new System.Windows.Forms.FlowLayoutPanel();
        this.panelConnectionConfiguration = new System.Windows.Forms.Panel();
        this.buttonConnect = new System.Windows.Forms.Button();
        this.buttonRefresh = new System.Windows.Forms.Button();
        this.buttonConfigureImageAndText = new System.Windows.Forms.Button();
        this.buttonConfigure = new System.Windows.Forms.Button();
        this.buttonObjects = new System.Windows.Forms.Button();
        this.panelSelectObjectsConfigurationContent = new System.Windows.Forms.Panel();
        this.buttonEditSelectedObject = new System.Windows.Forms.Button();
        this.buttonDeleteObjectConfiguration = new System.Windows.Forms.Button();
        this.panelPageContent = new System.Windows.Forms.Panel();
        this.menuStripMain = new System.Windows.Forms.MenuStrip();
        this.toolStripMenuFile = new System.Windows.Forms.ToolStripMenuItem();
        this.openToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
        this.saveToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
        this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
        this.closeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
        this.toolStripMenu = new System.Windows.Forms.ToolStripMenuItem();
        this.connectToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
        this.refreshToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
        this.sQLServerExtendedEventsConfigurationToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
        this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
        this.toolStripMenuHelp = new System.Windows.Forms.ToolStripMenuItem();
        this.registerToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
        this.toolStripContainer1 = new System.Windows.Forms.ToolStripContainer();
        this.statusStripMain = new System.Windows.Forms.StatusStrip();
        this.ProgressBar = new System.Windows.Forms.ToolStripProgressBar();
        this.toolStripStatusLabel = new System.Windows.Forms.ToolStripStatusLabel();
        this.backgroundWorkerSQLTools = new System.ComponentModel.BackgroundWorker();
        this.panelNavigation.SuspendLayout();
        this.panelConnectionConfigurationContent.SuspendLayout();
        this.panelConnectionConfiguration.SuspendLayout();
        this.panelSelectObjectsConfigurationContent.SuspendLayout();
        this.menuStripMain.SuspendLayout();
        this.toolStripContainer1.BottomToolStripPanel.SuspendLayout();
        this.toolStripContainer1.ContentPanel.SuspendLayout();
        this.toolStripContainer1.TopToolStripPanel.SuspendLayout();
        this.toolStripContainer1.SuspendLayout();
        this.statusStripMain.SuspendLayout();
        this.SuspendLayout();
        // 
        // panelNavigation
        // 
        this.panelNavigation.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                    | System.Windows.Forms.AnchorStyles.Left)));
        this.panelNavigation.BackColor = System.Drawing.Color.White;
        this.panelNavigation.Controls.Add(this.panelConnectionConfigurationContent);
        this.panelNavigation.Location = new System.Drawing.Point(6, 6);
        this.panelNavigation.Margin = new System.Windows.Forms.Padding(2, 4, 2, 4);
        this.panelNavigation.Name = "panelNavigation";
        this.panelNavigation.Size = new System.Drawing.Size(200, 532);
        this.panelNavigation.TabIndex = 0;
        // 
        // buttonConnection
        // 
        this.buttonConnection.AutoSize = true;
        this.buttonConnection.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("buttonConnection.BackgroundImage")));
        this.buttonConnection.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
        this.buttonConnection.FlatAppearance.BorderSize = 0;
        this.buttonConnection.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
        this.buttonConnection.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(238)));
        this.buttonConnection.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(39)))), ((int)(((byte)(51)))), ((int)(((byte)(58)))));
        this.buttonConnection.Image = ((System.Drawing.Image)(resources.GetObject("buttonConnection.Image")));
        this.buttonConnection.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonConnection.Location = new System.Drawing.Point(2, 4);
        this.buttonConnection.Margin = new System.Windows.Forms.Padding(2, 4, 2, 0);
        this.buttonConnection.Name = "buttonConnection";
        this.buttonConnection.Size = new System.Drawing.Size(187, 24);
        this.buttonConnection.TabIndex = 1;
        this.buttonConnection.Text = "ДОПОЛНИТЕЛЬНО";
        this.buttonConnection.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonConnection.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
        this.buttonConnection.UseVisualStyleBackColor = true;
        this.buttonConnection.Click += new System.EventHandler(delegate(object obj, EventArgs eventArgs)
            {
                panelConnectionConfiguration.Visible = !_panelConnectionConfigurationVisible;
                _panelConnectionConfigurationVisible = !_panelConnectionConfigurationVisible;
            });
        // 
        // panelConnectionConfigurationContent
        // 
        this.panelConnectionConfigurationContent.Controls.Add(this.buttonConnection);
        this.panelConnectionConfigurationContent.Controls.Add(this.panelConnectionConfiguration);
        this.panelConnectionConfigurationContent.Controls.Add(this.buttonObjects);
        this.panelConnectionConfigurationContent.Controls.Add(this.panelSelectObjectsConfigurationContent);
        this.panelConnectionConfigurationContent.Location = new System.Drawing.Point(4, 3);
        this.panelConnectionConfigurationContent.Margin = new System.Windows.Forms.Padding(2, 4, 2, 4);
        this.panelConnectionConfigurationContent.Name = "panelConnectionConfigurationContent";
        this.panelConnectionConfigurationContent.Size = new System.Drawing.Size(194, 531);
        this.panelConnectionConfigurationContent.TabIndex = 7;
        // 
        // panelConnectionConfiguration
        // 
        this.panelConnectionConfiguration.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(234)))), ((int)(((byte)(234)))), ((int)(((byte)(234)))));
        this.panelConnectionConfiguration.Controls.Add(this.buttonConnect);
        this.panelConnectionConfiguration.Controls.Add(this.buttonRefresh);
        this.panelConnectionConfiguration.Controls.Add(this.buttonConfigureImageAndText);
        this.panelConnectionConfiguration.Controls.Add(this.buttonConfigure);
        this.panelConnectionConfiguration.Location = new System.Drawing.Point(2, 28);
        this.panelConnectionConfiguration.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
        this.panelConnectionConfiguration.Name = "panelConnectionConfiguration";
        this.panelConnectionConfiguration.Size = new System.Drawing.Size(187, 138);
        this.panelConnectionConfiguration.TabIndex = 12;
        // 
        // buttonConnect
        // 
        this.buttonConnect.Enabled = false;
        this.buttonConnect.FlatAppearance.BorderSize = 0;
        this.buttonConnect.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
        this.buttonConnect.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(238)));
        this.buttonConnect.Image = ((System.Drawing.Image)(resources.GetObject("buttonConnect.Image")));
        this.buttonConnect.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonConnect.Location = new System.Drawing.Point(2, 80);
        this.buttonConnect.Margin = new System.Windows.Forms.Padding(0);
        this.buttonConnect.Name = "buttonConnect";
        this.buttonConnect.Size = new System.Drawing.Size(161, 22);
        this.buttonConnect.TabIndex = 5;
        this.buttonConnect.Text = "ПОДКЛЮЧЕНИЕ";
        this.buttonConnect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonConnect.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
        this.buttonConnect.UseVisualStyleBackColor = true;
        this.buttonConnect.Click += new System.EventHandler(delegate(object obj, EventArgs eventArgs)
            {
                if (_page == ViewKind.DocumenterOptions)
                    return;
                panelPageContent.Controls.Clear();
                _page = ViewKind.DocumenterOptions;
                if (IsDataViewDirty())
                {
                    _documenterOptionsControl = new DocumenterOptionsControl { Location = new Point(1, 1), Dock = DockStyle.Fill, Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom) | AnchorStyles.Left) | AnchorStyles.Right))), Size = new Size(panelPageContent.Size.Width - 2, panelPageContent.Size.Height - 2) };
                    SetDataViewDirty(false);
                }
                panelPageContent.Controls.Add(_documenterOptionsControl);
            });
        // 
        // buttonRefresh
        // 
        this.buttonRefresh.Enabled = false;
        this.buttonRefresh.FlatAppearance.BorderSize = 0;
        this.buttonRefresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
        this.buttonRefresh.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(238)));
        this.buttonRefresh.Image = ((System.Drawing.Image)(resources.GetObject("buttonRefresh.Image")));
        this.buttonRefresh.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonRefresh.Location = new System.Drawing.Point(2, 56);
        this.buttonRefresh.Margin = new System.Windows.Forms.Padding(0);
        this.buttonRefresh.Name = "buttonRefresh";
        this.buttonRefresh.Size = new System.Drawing.Size(161, 22);
        this.buttonRefresh.TabIndex = 4;
        this.buttonRefresh.Text = "ОБНОВИТЬ";
        this.buttonRefresh.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonRefresh.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
        this.buttonRefresh.UseVisualStyleBackColor = true;
        this.buttonRefresh.Click += new System.EventHandler(this.ButtonRefreshClick);
        // 
        // buttonConfigureImageAndText
        // 
        this.buttonConfigureImageAndText.FlatAppearance.BorderSize = 0;
        this.buttonConfigureImageAndText.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
        this.buttonConfigureImageAndText.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(238)));
        this.buttonConfigureImageAndText.Image = ((System.Drawing.Image)(resources.GetObject("buttonConfigureImageAndText.Image")));
        this.buttonConfigureImageAndText.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonConfigureImageAndText.Location = new System.Drawing.Point(2, 32);
        this.buttonConfigureImageAndText.Margin = new System.Windows.Forms.Padding(0);
        this.buttonConfigureImageAndText.Name = "buttonConfigureImageAndText";
        this.buttonConfigureImageAndText.Size = new System.Drawing.Size(161, 22);
        this.buttonConfigureImageAndText.TabIndex = 3;
        this.buttonConfigureImageAndText.Text = "НАСТРОЙКА";
        this.buttonConfigureImageAndText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonConfigureImageAndText.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
        this.buttonConfigureImageAndText.UseVisualStyleBackColor = true;
        this.buttonConfigureImageAndText.Click += new System.EventHandler(this.ButtonConfigureImageAndTextKlick);
        // 
        // buttonConfigure
        // 
        this.buttonConfigure.FlatAppearance.BorderSize = 0;
        this.buttonConfigure.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
        this.buttonConfigure.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(238)));
        this.buttonConfigure.Image = ((System.Drawing.Image)(resources.GetObject("buttonConfigure.Image")));
        this.buttonConfigure.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonConfigure.Location = new System.Drawing.Point(2, 8);
        this.buttonConfigure.Margin = new System.Windows.Forms.Padding(0);
        this.buttonConfigure.Name = "buttonConfigure";
        this.buttonConfigure.Size = new System.Drawing.Size(161, 22);
        this.buttonConfigure.TabIndex = 2;
        this.buttonConfigure.Text = "ВЫПОЛНЕНИЕ";
        this.buttonConfigure.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonConfigure.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
        this.buttonConfigure.UseVisualStyleBackColor = true;
        // 
        // buttonObjects
        // 
        this.buttonObjects.AutoSize = true;
        this.buttonObjects.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("buttonObjects.BackgroundImage")));
        this.buttonObjects.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
        this.buttonObjects.FlatAppearance.BorderSize = 0;
        this.buttonObjects.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
        this.buttonObjects.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(238)));
        this.buttonObjects.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(39)))), ((int)(((byte)(51)))), ((int)(((byte)(58)))));
        this.buttonObjects.Image = ((System.Drawing.Image)(resources.GetObject("buttonObjects.Image")));
        this.buttonObjects.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonObjects.Location = new System.Drawing.Point(2, 170);
        this.buttonObjects.Margin = new System.Windows.Forms.Padding(2, 4, 2, 0);
        this.buttonObjects.Name = "buttonObjects";
        this.buttonObjects.Size = new System.Drawing.Size(187, 30);
        this.buttonObjects.TabIndex = 13;
        this.buttonObjects.Text = "ОБЪЕКТЫ";
        this.buttonObjects.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonObjects.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
        this.buttonObjects.UseVisualStyleBackColor = true;
        this.buttonObjects.Click += new System.EventHandler(delegate(object obj, EventArgs eventArgs)
            {
                panelSelectObjectsConfigurationContent.Visible = !_panelSelectObjectsVisible;
                _panelSelectObjectsVisible = !_panelSelectObjectsVisible;
            });
        // 
        // panelSelectObjectsConfigurationContent
        // 
        this.panelSelectObjectsConfigurationContent.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(234)))), ((int)(((byte)(234)))), ((int)(((byte)(234)))));
        this.panelSelectObjectsConfigurationContent.Controls.Add(this.buttonEditSelectedObject);
        this.panelSelectObjectsConfigurationContent.Controls.Add(this.buttonDeleteObjectConfiguration);
        this.panelSelectObjectsConfigurationContent.Location = new System.Drawing.Point(2, 200);
        this.panelSelectObjectsConfigurationContent.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
        this.panelSelectObjectsConfigurationContent.Name = "panelSelectObjectsConfigurationContent";
        this.panelSelectObjectsConfigurationContent.Size = new System.Drawing.Size(187, 97);
        this.panelSelectObjectsConfigurationContent.TabIndex = 13;
        // 
        // buttonEditSelectedObject
        // 
        this.buttonEditSelectedObject.Enabled = false;
        this.buttonEditSelectedObject.FlatAppearance.BorderSize = 0;
        this.buttonEditSelectedObject.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
        this.buttonEditSelectedObject.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(238)));
        this.buttonEditSelectedObject.Image = ((System.Drawing.Image)(resources.GetObject("buttonEditSelectedObject.Image")));
        this.buttonEditSelectedObject.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonEditSelectedObject.Location = new System.Drawing.Point(2, 31);
        this.buttonEditSelectedObject.Margin = new System.Windows.Forms.Padding(0);
        this.buttonEditSelectedObject.Name = "buttonEditSelectedObject";
        this.buttonEditSelectedObject.Size = new System.Drawing.Size(180, 22);
        this.buttonEditSelectedObject.TabIndex = 7;
        this.buttonEditSelectedObject.Text = "СВОЙСТВА ОБЪЕКТА";
        this.buttonEditSelectedObject.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonEditSelectedObject.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
        this.buttonEditSelectedObject.UseVisualStyleBackColor = true;
        this.buttonEditSelectedObject.Click += new System.EventHandler(ExtendedPropertyPresenterToolStripMenuItemClick);

        // 
        // buttonDeleteObjectConfiguration
        // 
        this.buttonDeleteObjectConfiguration.Enabled = false;
        this.buttonDeleteObjectConfiguration.FlatAppearance.BorderSize = 0;
        this.buttonDeleteObjectConfiguration.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
        this.buttonDeleteObjectConfiguration.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(238)));
        this.buttonDeleteObjectConfiguration.Image = ((System.Drawing.Image)(resources.GetObject("buttonDelete.Image")));
        this.buttonDeleteObjectConfiguration.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonDeleteObjectConfiguration.Location = new System.Drawing.Point(2, 7);
        this.buttonDeleteObjectConfiguration.Margin = new System.Windows.Forms.Padding(0);
        this.buttonDeleteObjectConfiguration.Name = "buttonDelete";
        this.buttonDeleteObjectConfiguration.Size = new System.Drawing.Size(180, 22);
        this.buttonDeleteObjectConfiguration.TabIndex = 6;
        this.buttonDeleteObjectConfiguration.Text = "УДАЛИТЬ ВЫДЕЛЕННЫЕ";
        this.buttonDeleteObjectConfiguration.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
        this.buttonDeleteObjectConfiguration.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
        this.buttonDeleteObjectConfiguration.UseVisualStyleBackColor = true;
        // 
        // panelPageContent
        // 
        this.panelPageContent.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                    | System.Windows.Forms.AnchorStyles.Left)
                    | System.Windows.Forms.AnchorStyles.Right)));
        this.panelPageContent.BackColor = System.Drawing.Color.White;
        this.panelPageContent.Location = new System.Drawing.Point(212, 6);
        this.panelPageContent.Margin = new System.Windows.Forms.Padding(2, 0, 2, 4);
        this.panelPageContent.Name = "panelPageContent";
        this.panelPageContent.Padding = new System.Windows.Forms.Padding(2, 4, 2, 4);
        this.panelPageContent.Size = new System.Drawing.Size(533, 532);
        this.panelPageContent.TabIndex = 2;
        // 
        // menuStripMain
        // 
        this.menuStripMain.Dock = System.Windows.Forms.DockStyle.None;
        this.menuStripMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
        this.toolStripMenuFile,
        this.toolStripMenu,
        this.toolStripMenuHelp});
        this.menuStripMain.Location = new System.Drawing.Point(0, 0);
        this.menuStripMain.Name = "menuStripMain";
        this.menuStripMain.Size = new System.Drawing.Size(751, 24);
        this.menuStripMain.TabIndex = 7;
        this.menuStripMain.Text = "menuStripMain";
        // 
        // toolStripMenuFile
        // 
        this.toolStripMenuFile.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
        this.openToolStripMenuItem,
        this.saveToolStripMenuItem,
        this.toolStripSeparator1,
        this.closeToolStripMenuItem});
        this.toolStripMenuFile.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
        this.toolStripMenuFile.Name = "toolStripMenuFile";
        this.toolStripMenuFile.Size = new System.Drawing.Size(37, 20);
        this.toolStripMenuFile.Text = "ФАЙЛ";
        // 
        // openToolStripMenuItem
        // 
        this.openToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("openToolStripMenuItem.Image")));
        this.openToolStripMenuItem.Name = "openToolStripMenuItem";
        this.openToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.O)));
        this.openToolStripMenuItem.Size = new System.Drawing.Size(195, 22);
        this.openToolStripMenuItem.Text = "ДОБАВИТЬ ОБЪЕКТЫ";
        this.openToolStripMenuItem.Click += new System.EventHandler(delegate(object obj, EventArgs eventArgs)
            {
                var openFileDialog1 = new OpenFileDialog
                                          {
                                              InitialDirectory =
                                                  Environment.GetFolderPath(Environment.SpecialFolder.Personal),
                                              Title = Resources.OpenFileDialogAddObjectsToAggregatorText,
                                              Filter = Resources.CSVFileDialogFilter
                                          };
                if (openFileDialog1.ShowDialog() != DialogResult.OK)
                    return;

                string selectedXmlFile = openFileDialog1.FileName;

                if (string.IsNullOrEmpty(selectedXmlFile) || !File.Exists(selectedXmlFile))
                    return;

                ProjectEventArgs projectEventArgs = _objectSelectorStorage.LoadProject(selectedXmlFile);
                ObjectTreeView.ProjectData = projectEventArgs;
                if (projectEventArgs == null) return;

                if (_documenterOptionsControl != null)
                    _documenterOptionsControl.RefreshOnUiThread();

                string connectedDataSource =
                    SqlConnectionInformation.Instance.ServerInstance != null
                        ? SqlConnectionInformation.Instance.ServerInstance.ToString()
                        : string.Empty;
                string projectDataSource = projectEventArgs.ServerName;

                if (_connected && connectedDataSource.Equals(projectDataSource) && _objectTreeViewControl != null)
                {
                    _objectTreeViewControl.InitilizeTree();
                }
                else
                {
                    if (!connectedDataSource.Equals(projectDataSource))
                        _serverConnectionControl.ServerComboBox.Text = projectDataSource;

                    var args = new FlagEventArgs();
                    args.SetFlag(true);
                    Connect(this, args);
                }
            });
        // 
        // saveToolStripMenuItem
        // 
        this.saveToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("saveToolStripMenuItem.Image")));
        this.saveToolStripMenuItem.Name = "saveToolStripMenuItem";
        this.saveToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.S)));
        this.saveToolStripMenuItem.Size = new System.Drawing.Size(195, 22);
        this.saveToolStripMenuItem.Text = "СОХРАНИТЬ ОБЪЕКТЫ";
        this.saveToolStripMenuItem.Click += new System.EventHandler(delegate(object obj, EventArgs eventArgs)
            {
                if (_connected && _objectSelectorStorage.HasObjects())
                {
                    var fileDialog = new SaveFileDialog
                                         {
                                             InitialDirectory =
                                                 Environment.GetFolderPath(Environment.SpecialFolder.Personal),
                                             Title = Resources.SaveToolStripMenuItem,
                                             Filter = Resources.CSVFileDialogFilter
                                         };

                    if (fileDialog.ShowDialog() != DialogResult.OK)
                        return;

                    _objectSelectorStorage.SaveProject(fileDialog.FileName);
                }
                else
                {
                    MessageBox.Show(Resources.InformationAggregatorIsEmpty, Resources.InformationAggregatorIsEmptyCaption, MessageBoxButtons.OK,
                                    MessageBoxIcon.Information);
                }
            });
        // 
        // toolStripSeparator1
        // 
        this.toolStripSeparator1.Name = "toolStripSeparator1";
        this.toolStripSeparator1.Size = new System.Drawing.Size(192, 6);
        // 
        // closeToolStripMenuItem
        // 
        this.closeToolStripMenuItem.Name = "closeToolStripMenuItem";
        this.closeToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Alt | System.Windows.Forms.Keys.F4)));
        this.closeToolStripMenuItem.Size = new System.Drawing.Size(195, 22);
        this.closeToolStripMenuItem.Text = "ВЫХОД";
        this.closeToolStripMenuItem.Click += ToolStripMenuItemExitClick;
        // 
        // toolStripMenu
        // 
        this.toolStripMenu.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
        this.connectToolStripMenuItem,
        this.refreshToolStripMenuItem});
        this.toolStripMenu.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
        this.toolStripMenu.Name = "toolStripMenu";
        this.toolStripMenu.Size = new System.Drawing.Size(59, 20);
        this.toolStripMenu.Text = "СЕРВИС";
        // 
        // connectToolStripMenuItem
        // 
        this.connectToolStripMenuItem.Enabled = false;
        this.connectToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("connectToolStripMenuItem.Image")));
        this.connectToolStripMenuItem.Name = "connectToolStripMenuItem";
        this.connectToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.E)));
        this.connectToolStripMenuItem.Size = new System.Drawing.Size(250, 22);
        this.connectToolStripMenuItem.Text = "ПОДКЛЮЧЕНИЕ";
        this.connectToolStripMenuItem.Click += ExtendedPropertyPresenterToolStripMenuItemClick;
        // 
        // refreshToolStripMenuItem
        // 
        this.refreshToolStripMenuItem.Enabled = false;
        this.refreshToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("refreshToolStripMenuItem.Image")));
        this.refreshToolStripMenuItem.Name = "refreshToolStripMenuItem";
        this.refreshToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F5;
        this.refreshToolStripMenuItem.Size = new System.Drawing.Size(250, 22);
        this.refreshToolStripMenuItem.Text = "ОБНОВИТЬ ОБЪЕКТЫ";
        // 
        // toolStripMenuHelp
        // 
        this.toolStripMenuHelp.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
        this.sQLServerExtendedEventsConfigurationToolStripMenuItem,
        this.toolStripSeparator2,
        this.registerToolStripMenuItem});
        this.toolStripMenuHelp.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
        this.toolStripMenuHelp.Name = "toolStripMenuHelp";
        this.toolStripMenuHelp.ShowShortcutKeys = false;
        this.toolStripMenuHelp.Size = new System.Drawing.Size(44, 20);
        this.toolStripMenuHelp.Text = "СПРАВКА";
        // 
        // sQLServerExtendedEventsConfigurationToolStripMenuItem
        // 
        this.sQLServerExtendedEventsConfigurationToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("sQLServerExtendedEventsConfigurationToolStripMenuItem.Image")));
        this.sQLServerExtendedEventsConfigurationToolStripMenuItem.Name = "sQLServerExtendedEventsConfigurationToolStripMenuItem";
        this.sQLServerExtendedEventsConfigurationToolStripMenuItem.Size = new System.Drawing.Size(179, 22);
        this.sQLServerExtendedEventsConfigurationToolStripMenuItem.Text = "РЕДАКТОР СВЕДЕНИЙ";
        this.sQLServerExtendedEventsConfigurationToolStripMenuItem.Click += new System.EventHandler(this.SqlServerExtendedEventsConfigurationToolStripMenuItemClick);
        // 
        // toolStripSeparator2
        // 
        this.toolStripSeparator2.Name = "toolStripSeparator2";
        this.toolStripSeparator2.Size = new System.Drawing.Size(176, 6);
        // 
        // registerToolStripMenuItem
        // 
        this.registerToolStripMenuItem.Name = "registerToolStripMenuItem";
        this.registerToolStripMenuItem.Size = new System.Drawing.Size(179, 22);
        this.registerToolStripMenuItem.Text = "НАСТРОЙКА ЛИЦЕНЗИИ";
        this.registerToolStripMenuItem.Click += new System.EventHandler(delegate(object sender, EventArgs e)
        {
            var form = new AboutForm();
            form.ShowDialog();
        });
        // 
        // toolStripContainer1
        // 
        // 
        // toolStripContainer1.BottomToolStripPanel
        // 
        this.toolStripContainer1.BottomToolStripPanel.Controls.Add(this.statusStripMain);
        // 
        // toolStripContainer1.ContentPanel
        // 
        this.toolStripContainer1.ContentPanel.AutoScroll = true;
        this.toolStripContainer1.ContentPanel.Controls.Add(this.panelPageContent);
        this.toolStripContainer1.ContentPanel.Controls.Add(this.panelNavigation);
        this.toolStripContainer1.ContentPanel.Margin = new System.Windows.Forms.Padding(2, 4, 2, 4);
        this.toolStripContainer1.ContentPanel.Size = new System.Drawing.Size(751, 549);
        this.toolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
        this.toolStripContainer1.Location = new System.Drawing.Point(0, 0);
        this.toolStripContainer1.Margin = new System.Windows.Forms.Padding(2, 4, 2, 4);
        this.toolStripContainer1.Name = "toolStripContainer1";
        this.toolStripContainer1.Size = new System.Drawing.Size(751, 599);
        this.toolStripContainer1.TabIndex = 8;
        this.toolStripContainer1.Text = "toolStripContainer1";
        // 
        // toolStripContainer1.TopToolStripPanel
        // 
        this.toolStripContainer1.TopToolStripPanel.Controls.Add(this.menuStripMain);
        // 
        // statusStripMain
        // 
        this.statusStripMain.Dock = System.Windows.Forms.DockStyle.None;
        this.statusStripMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
        this.ProgressBar,
        this.toolStripStatusLabel});
        this.statusStripMain.Location = new System.Drawing.Point(0, 0);
        this.statusStripMain.Name = "statusStripMain";
        this.statusStripMain.Size = new System.Drawing.Size(751, 26);
        this.statusStripMain.TabIndex = 9;
        this.statusStripMain.Text = "statusStrip1";
        // 
        // ProgressBar
        // 
        this.ProgressBar.Margin = new System.Windows.Forms.Padding(5, 5, 1, 5);
        this.ProgressBar.MarqueeAnimationSpeed = 50;
        this.ProgressBar.Name = "toolStripSignProcessBar";
        this.ProgressBar.Size = new System.Drawing.Size(201, 16);
        // 
        // toolStripStatusLabel
        // 
        this.toolStripStatusLabel.BackColor = System.Drawing.SystemColors.Control;
        this.toolStripStatusLabel.Font = new System.Drawing.Font("Open Sans", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
        this.toolStripStatusLabel.Name = "toolStripStatusLabel";
        this.toolStripStatusLabel.Size = new System.Drawing.Size(0, 21);
        // 
        // backgroundWorkerSQLTools
        // 
        this.backgroundWorkerSQLTools.DoWork += new System.ComponentModel.DoWorkEventHandler(this.backgroundWorkerSQLTools_DoWork);
        this.backgroundWorkerSQLTools.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.backgroundWorkerSQLTools_RunWorkerCompleted);
        // 
        // MainForm
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(153)))), ((int)(((byte)(153)))), ((int)(((byte)(153)))));
        this.ClientSize = new System.Drawing.Size(751, 599);
        this.Controls.Add(this.toolStripContainer1);
        this.Font = new System.Drawing.Font("Open Sans", 8.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(238)));
        this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
        this.MainMenuStrip = this.menuStripMain;
        this.Margin = new System.Windows.Forms.Padding(2, 4, 2, 4);
        this.MinimumSize = new System.Drawing.Size(759, 606);
        this.Name = "MainForm";
        this.Text = "МАСТЕР ДОКУМЕНТИРОВАНИЯ БАЗЫ ДАННЫХ MICROSOFT SQL SERVER";
        this.Load += new System.EventHandler(this.FormLoad);
        this.panelNavigation.ResumeLayout(false);
        this.panelConnectionConfigurationContent.ResumeLayout(false);
        this.panelConnectionConfigurationContent.PerformLayout();
        this.panelConnectionConfiguration.ResumeLayout(false);
        this.panelSelectObjectsConfigurationContent.ResumeLayout(false);
        this.menuStripMain.ResumeLayout(false);
        this.menuStripMain.PerformLayout();
        this.toolStripContainer1.BottomToolStripPanel.ResumeLayout(false);
        this.toolStripContainer1.BottomToolStripPanel.PerformLayout();
        this.toolStripContainer1.ContentPanel.ResumeLayout(false);
        this.toolStripContainer1.TopToolStripPanel.ResumeLayout(false);
        this.toolStripContainer1.TopToolStripPanel.PerformLayout();
        this.toolStripContainer1.ResumeLayout(false);
        this.toolStripContainer1.PerformLayout();
        this.statusStripMain.ResumeLayout(false);
        this.statusStripMain.PerformLayout();
        this.ResumeLayout(false);
    }

    /// <summary>
    /// The dirty flags are plain fields with no locking; they are read and written only by handlers
    /// on the UI thread.
    /// </summary>
    public bool IsDataViewDirty()
    {
        return _dataViewDirty;
    }

    public void SetDataViewDirty(bool dirty)
    {
        _dataViewDirty = dirty;
    }

    public bool IsTreeDirty()
    {
        return _treeDirty;
    }

    public void SetTreeDirty(bool dirty)
    {
        _treeDirty = dirty;
    }

    /// <summary>
    /// Shows the server connection page. A FlagEventArgs argument, as sent by project loading,
    /// passes its flag to StartWaitAnimation whether or not the page was already shown. Plain
    /// EventArgs, as sent by buttonConfigure, only switch the page.
    /// </summary>
    private void Connect(object sender, EventArgs e)
    {
        var eventArgs = e as FlagEventArgs;
        switch (_page)
        {
            case ViewKind.ServerConnection:
                if(eventArgs != null)
                    _serverConnectionControl.StartWaitAnimation(eventArgs.GetFlag());
                break;
            default:
                panelPageContent.Controls.Clear();
                _page = ViewKind.ServerConnection;
                if (eventArgs != null)
                    _serverConnectionControl.StartWaitAnimation(eventArgs.GetFlag());
                panelPageContent.Controls.Add(_serverConnectionControl);
                break;
        }
    }

    /// <summary>
    /// Same switch as the connection control's OK handler.
    /// </summary>
    private void ButtonConfigureImageAndTextKlick(object sender, EventArgs e)
    {
        if (_page == ViewKind.ConnectionSettings)
            return;
        panelPageContent.Controls.Clear();
        _page = ViewKind.ConnectionSettings;
        panelPageContent.Controls.Add(_connectionSettingsPanel);
    }

    /// <summary>
    /// Shows the object tree. When the tree flag is set, a new control replaces the old one and
    /// loads its tree; otherwise the existing control, with its current state, is put back.
    /// </summary>
    private void ButtonRefreshClick(object sender, EventArgs e)
    {
        if (_page == ViewKind.ObjectSelection)
            return;
        panelPageContent.Controls.Clear();
        _page = ViewKind.ObjectTree;
        if (IsTreeDirty())
        {
            // The size leaves one pixel on each side, so a 533 by 532 panel gives 531 by 530.
            _objectTreeViewControl = new ObjectTreeViewControl(_imageList) { HorizontalScroll = { Enabled = true }, Location = new Point(1, 1), Dock = DockStyle.Fill, Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom) | AnchorStyles.Left) | AnchorStyles.Right))), Size = new Size(panelPageContent.Size.Width - 2, panelPageContent.Size.Height - 2) };
            _objectTreeViewControl.InitilizeTree();
            SetTreeDirty(false);
        }
        panelPageContent.Controls.Add(_objectTreeViewControl);
    }

    private void ToolStripMenuItemExitClick(object sender, EventArgs e)
    {
        Application.Exit();
    }

    /// <summary>
    /// Starts the external tool as a separate process, with the version read from VersionReader
    /// formatted into its arguments.
    /// </summary>
    private void SqlServerExtendedEventsConfigurationToolStripMenuItemClick(object sender, EventArgs e)
    {
        string version = VersionReader.ReadVersion(false);
        var startInfo = new ProcessStartInfo
                            {
                                FileName = Resources.ExternalToolFileName,
                                Arguments = string.Format(Resources.ExternalToolArgumentsFormat, version)
                            };
        Process.Start(startInfo);
    }

    /// <summary>
    /// Starts a documentation run. It refuses with a message when no objects are stored and returns
    /// when the dialog gives no options or an empty output path. UiThreadStart disables the
    /// controls that lead here, so a second RunWorkerAsync on a busy worker, which throws
    /// InvalidOperationException, is not reached through them.
    /// </summary>
    private void EditSqlServerExtEnd(object sender, EventArgs e)
    {
        bool hasObjects = _objectSelectorStorage.HasObjects();
        if (!hasObjects)
        {
            MessageBox.Show(Resources.InformationDocumentationAggregatorIsEmpty, 
                Resources.InformationDocumentationAggregatorIsEmptyCaption, 
                MessageBoxButtons.OK, 
                MessageBoxIcon.Information);
            return;
        }
        var optionsDialog = new DocumenterOptionsDialog();
        DocumenterOptionsDialog.DocumenterOptions options = optionsDialog.GetOptions();
        if (options == null || string.IsNullOrEmpty(options.GetOutputDirectory().FullName))
            return;
        Invoke(new MethodInvoker(UiThreadStart));
        backgroundWorkerSQLTools.RunWorkerAsync(options);
    }

    /// <summary>
    /// The editor receives an unopened connection to the master database and the shared image list.
    /// </summary>
    private void ExtendedPropertyPresenterToolStripMenuItemClick(object sender, EventArgs e)
    {
        var sqlConnection = new SqlConnection(SqlHelper.GetConnectionStringForMasterDb());
        var extendedPropertyPresenter = new EditorForm(sqlConnection, _imageList );
        extendedPropertyPresenter.ShowDialog();
    }

    /// <summary>
    /// Disables the same controls that the success handler in the constructor enables again.
    /// </summary>
    private void ServerConnectionConnecting(object sender, EventArgs e)
    {
        ProgressBar.Style = ProgressBarStyle.Marquee;
        toolStripStatusLabel.Text = Resources.InformationConnecting;
        refreshToolStripMenuItem.Enabled = false;
        buttonDeleteObjectConfiguration.Enabled = false;
        connectToolStripMenuItem.Enabled = false;
        buttonEditSelectedObject.Enabled = false;
        buttonRefresh.Enabled = false;
        buttonConnect.Enabled = false;
    }

    private void ServerConnectionFailed(object sender, EventArgs e)
    {
        // The failure text is passed as the sender; any non-string sender leaves the label empty.
        toolStripStatusLabel.Text = sender as string;
        _connected = false;
    }

    /// <summary>
    /// Collects the embedded SQL scripts as two parallel lists. Index i holds the same resource's
    /// name and stream in both, which is the pairing ProceedAllQueries2 receives.
    /// </summary>
    private void FormLoad(object sender, EventArgs e)
    {
        try
        {
            var fileNamesInDocFolder = new List<string>();
            var filesInDocFolder = new List<Stream>();
            Assembly assembly = Assembly.GetExecutingAssembly();
            // Its return value is not used.
            ResourceNameLister.GetResourceNames(assembly);

            fileNamesInDocFolder.Add(Resources.ServerSysInfo);
            // GetManifestResourceStream returns null for a name that is not embedded, and that
            // null is added to the list as it is.
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.ServerSysInfo));

            fileNamesInDocFolder.Add(Resources.ServerNameScalarFunction);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.ServerNameScalarFunction));

            fileNamesInDocFolder.Add(Resources.DatabaseNameScalarFunction);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.DatabaseNameScalarFunction));

            fileNamesInDocFolder.Add(Resources.SpGetTableStatistics);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SpGetTableStatistics));

            fileNamesInDocFolder.Add(Resources.SpFullDocumentation);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SpFullDocumentation));

            fileNamesInDocFolder.Add(Resources.SpClrObjectsInfo);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SpClrObjectsInfo));

            fileNamesInDocFolder.Add(Resources.SqlObjectProperties);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlObjectProperties));

            fileNamesInDocFolder.Add(Resources.SqlModuleMetadata);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlModuleMetadata));

            fileNamesInDocFolder.Add(Resources.SqlComputedColumnExpression);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlComputedColumnExpression));

            fileNamesInDocFolder.Add(Resources.SqlGeneratedClrMethods);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlGeneratedClrMethods));

            fileNamesInDocFolder.Add(Resources.SqlGetInsertStatement);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlGetInsertStatement));

            fileNamesInDocFolder.Add(Resources.SqlTableColumns);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlTableColumns));

            fileNamesInDocFolder.Add(Resources.SqlClrModuleParameters);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlClrModuleParameters));

            fileNamesInDocFolder.Add(Resources.SqlUserObjectsExtIndexes);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlUserObjectsExtIndexes));

            fileNamesInDocFolder.Add(Resources.SqlClrModules);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlClrModules));

            fileNamesInDocFolder.Add(Resources.SqlModules);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlModules));

            fileNamesInDocFolder.Add(Resources.SqlObjectsPropsAndExtEndedProps);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlObjectsPropsAndExtEndedProps));

            fileNamesInDocFolder.Add(Resources.SqlObjectsWithSqlDefinition);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlObjectsWithSqlDefinition));

            fileNamesInDocFolder.Add(Resources.SqlUserObjectsExtended);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlUserObjectsExtended));

            fileNamesInDocFolder.Add(Resources.SqlTriggerDefinitions);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlTriggerDefinitions));

            fileNamesInDocFolder.Add(Resources.SqlUserObjectsExtKeys);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlUserObjectsExtKeys));

            fileNamesInDocFolder.Add(Resources.SqlDependencies);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlDependencies));

            fileNamesInDocFolder.Add(Resources.SqlForeignKeys);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlForeignKeys));

            fileNamesInDocFolder.Add(Resources.SqlForeignKeyTableColumns);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlForeignKeyTableColumns));

            fileNamesInDocFolder.Add(Resources.SqlTableConstraintsChecks);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlTableConstraintsChecks));

            fileNamesInDocFolder.Add(Resources.SqlDataDistribution);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlDataDistribution));

            fileNamesInDocFolder.Add(Resources.SqlPartitionFunctions);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlPartitionFunctions));

            fileNamesInDocFolder.Add(Resources.SqlPartitionSchemes);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlPartitionSchemes));

            fileNamesInDocFolder.Add(Resources.SqlTablePartitioning);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlTablePartitioning));

            fileNamesInDocFolder.Add(Resources.SqlIndexesAndStatistics);
            filesInDocFolder.Add(assembly.GetManifestResourceStream(Resources.SqlIndexesAndStatistics));

            // Replaces the empty list set by the field initializer; if anything above throws, that
            // empty list stays.
            Queries = QueryParser.ProceedAllQueries2(filesInDocFolder, fileNamesInDocFolder);
           
        }
        catch (Exception exception)
        {
            // The error is logged and the form still opens, with Queries left as it was.
            ErrorLogger.LogAndSendFile(exception);
        }
    }
}
