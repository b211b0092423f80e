/*
 * Lets the user pick a SQL Server instance and an authentication mode, then connects in the
 * background. On load, the combo box is filled with saved server names, and a network lookup
 * worker then appends the instances it discovers. Connect raises the connecting notification,
 * swaps the button states and starts the connection worker. That worker stores the instance, mode
 * and credentials in the shared SqlConnectionInformation singleton and fetches the server version
 * on a thread that it can abort. The completion handler restores the buttons and reports
 * cancellation or errors through the failed handlers; on success it raises the succeeded handlers
 * and saves the server name to settings.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Threading;
using SqlTools;
using SqlDoc.Properties;
using EventHandler = System.EventHandler;

public sealed class ServerConnectionControl : UserControl
{
    #region Fields

	IContainer components;
	public ComboBox ServerComboBox;
	Label label1;
	RadioButton RadioWindows;
	RadioButton RadioSql;
	Label UserNameLabel;
	Panel Panel;
	Label label5;
	Label label4;
	TextBox Password;
	TextBox UserName;
	Button ProceedButton;
	BackgroundWorker NetworkServerLookupWorker;
	BackgroundWorker ConnectionWorker;
	GroupBox ResourceGroup;
	GroupBox ConfigurationGroup;
	Button CancelButton;
	Label waitLabel;
	System.Windows.Forms.Timer flashingTimer;
	Button AboutButton;
	Panel MainPanel;

    /// <summary>
    /// Notifications are kept as private delegates with paired Add/Remove methods; each one is
    /// raised with null event args.
    /// </summary>
    private EventHandler connectionClicked;
    public void AddConnecting(EventHandler handler) { connectionClicked += handler; }
    public void RemoveConnecting(EventHandler handler) { connectionClicked -= handler; }
    private EventHandler connectionCompleted;
    public void AddConnectionFinished(EventHandler handler) { connectionCompleted += handler; }
    public void RemoveConnectionFinished(EventHandler handler) { connectionCompleted -= handler; }
    private EventHandler connectionSucceeded;
    public void AddConnectionSucceeded(EventHandler handler) { connectionSucceeded += handler; }
    public void RemoveConnectionSucceeded(EventHandler handler) { connectionSucceeded -= handler; }
    /// <summary>
    /// Raised with the message text passed as the sender argument, not this control.
    /// </summary>
    private EventHandler messageOccured;
    public void AddConnectionFailed(EventHandler handler) { messageOccured += handler; }
    public void RemoveConnectionFailed(EventHandler handler) { messageOccured -= handler; }
    private EventHandler aboutButtonClicked;
    public void AddOkClicked(EventHandler handler) { aboutButtonClicked += handler; }
    public void RemoveOkClicked(EventHandler handler) { aboutButtonClicked -= handler; }
        
    /// <summary>
    /// Counts timer ticks since StartWaitAnimation reset it; flashingTimer_Tick uses it to decide
    /// when to stop blinking.
    /// </summary>
    int flashCount = 0;
    #endregion

    #region Constructor & Dispose

    public ServerConnectionControl()
      : base()
    {
      InitializeComponent();
            
      // Assigned after InitializeComponent, so it replaces the Font scaling mode set there.
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
    }

	protected override void Dispose (bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose (disposing);
    }

    #endregion

    #region Form Initialization
		
	/// <summary>
	/// Builds the layout and wires the handlers. The connection-completed handler runs in this
	/// order: it raises the completed notification, re-enables Connect and disables Cancel, then
	/// reports a cancellation or error. It returns early on error or when nothing subscribed to
	/// success. Otherwise it raises success and, if needed, creates LastUsedServers. It then adds
	/// the server text only when that text is non-empty and not already listed, and saves settings.
	/// </summary>
	void InitializeComponent()
    {
      this.components = new Container();
		this.ServerComboBox = new ComboBox();
		this.label1 = new Label();
		this.RadioSql = new RadioButton();
		this.RadioWindows = new RadioButton();
		this.label5 = new Label();
		this.Panel = new Panel();
		this.UserNameLabel = new Label();
		this.label4 = new Label();
		this.Password = new TextBox();
		this.UserName = new TextBox();
		this.ProceedButton = new Button();
		this.NetworkServerLookupWorker = new BackgroundWorker();
		this.ConnectionWorker = new BackgroundWorker();
		this.ResourceGroup = new GroupBox();
		this.ConfigurationGroup = new GroupBox();
		this.CancelButton = new Button();
		this.waitLabel = new Label();
		this.flashingTimer = new System.Windows.Forms.Timer(this.components);
		this.AboutButton = new Button();
		this.MainPanel = new Panel();
		this.Panel.SuspendLayout();
		this.ResourceGroup.SuspendLayout();
		this.ConfigurationGroup.SuspendLayout();
		this.MainPanel.SuspendLayout();
		this.SuspendLayout();
		// 
		// ServerComboBox
		// 
		this.ServerComboBox.FormattingEnabled = true;
		this.ServerComboBox.Location = new System.Drawing.Point(21, 37);
		this.ServerComboBox.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
		this.ServerComboBox.Name = "ServerName";
		this.ServerComboBox.Size = new System.Drawing.Size(284, 23);
		this.ServerComboBox.TabIndex = 24;
		// 
		// label1
		// 
		this.label1.AutoSize = true;
		this.label1.ForeColor = System.Drawing.SystemColors.WindowText;
		this.label1.ImeMode = System.Windows.Forms.ImeMode.NoControl;
		this.label1.Location = new System.Drawing.Point(17, 25);
		this.label1.Name = "label1";
		this.label1.Size = new System.Drawing.Size(87, 15);
		this.label1.TabIndex = 25;
		this.label1.Text = "Available Servers:";
		// 
		// RadioSql
		// 
		this.RadioSql.AutoSize = true;
		this.RadioSql.ForeColor = System.Drawing.SystemColors.WindowText;
		this.RadioSql.ImeMode = System.Windows.Forms.ImeMode.NoControl;
		this.RadioSql.Location = new System.Drawing.Point(28, 78);
		this.RadioSql.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
		this.RadioSql.Name = "RadioSql";
		this.RadioSql.Size = new System.Drawing.Size(87, 19);
		this.RadioSql.TabIndex = 27;
		this.RadioSql.Text = "SQL Server";
		this.RadioSql.UseVisualStyleBackColor = true;
		this.RadioSql.CheckedChanged += new System.EventHandler(RadioSql_CheckedChanged);
		// 
		// RadioWindows
		// 
		this.RadioWindows.AutoSize = true;
		this.RadioWindows.Checked = true;
		this.RadioWindows.ForeColor = System.Drawing.SystemColors.WindowText;
		this.RadioWindows.ImeMode = System.Windows.Forms.ImeMode.NoControl;
		this.RadioWindows.Location = new System.Drawing.Point(28, 53);
		this.RadioWindows.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
		this.RadioWindows.Name = "RadioWindows";
		this.RadioWindows.Size = new System.Drawing.Size(75, 19);
		this.RadioWindows.TabIndex = 26;
		this.RadioWindows.TabStop = true;
		this.RadioWindows.Text = "Windows";
		this.RadioWindows.UseVisualStyleBackColor = true;
		// 
		// label5
		// 
		this.label5.AutoSize = true;
		this.label5.ForeColor = System.Drawing.SystemColors.WindowText;
		this.label5.ImeMode = System.Windows.Forms.ImeMode.NoControl;
		this.label5.Location = new System.Drawing.Point(10, 10);
		this.label5.Name = "label5";
		this.label5.Size = new System.Drawing.Size(72, 15);
		this.label5.TabIndex = 28;
		this.label5.Text = "Authentication";
		// 
		// Panel
		// 
		this.Panel.Controls.Add(this.UserNameLabel);
		this.Panel.Controls.Add(this.label4);
		this.Panel.Controls.Add(this.Password);
		this.Panel.Controls.Add(this.UserName);
		this.Panel.Controls.Add(this.label5);
		this.Panel.Enabled = false;
		this.Panel.ForeColor = System.Drawing.SystemColors.WindowText;
		this.Panel.Location = new System.Drawing.Point(6, 127);
		this.Panel.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
		this.Panel.Name = "Panel";
		this.Panel.Size = new System.Drawing.Size(301, 103);
		this.Panel.TabIndex = 29;
		// 
		// UserNameLabel
		// 
		this.UserNameLabel.AutoSize = true;
		this.UserNameLabel.ImeMode = System.Windows.Forms.ImeMode.NoControl;
		this.UserNameLabel.Location = new System.Drawing.Point(10, 68);
		this.UserNameLabel.Margin = new System.Windows.Forms.Padding(0);
		this.UserNameLabel.Name = "UserNameLabel";
		this.UserNameLabel.Size = new System.Drawing.Size(64, 15);
		this.UserNameLabel.TabIndex = 24;
		this.UserNameLabel.Text = "User name:";
		// 
		// label4
		// 
		this.label4.AutoSize = true;
		this.label4.ImeMode = System.Windows.Forms.ImeMode.NoControl;
		this.label4.Location = new System.Drawing.Point(10, 38);
		this.label4.Margin = new System.Windows.Forms.Padding(0);
		this.label4.Name = "label4";
		this.label4.Size = new System.Drawing.Size(36, 15);
		this.label4.TabIndex = 23;
		this.label4.Text = "Login:";
		// 
		// Password
		// 
		this.Password.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left) 
            | AnchorStyles.Right)));
		this.Password.Location = new System.Drawing.Point(87, 65);
		this.Password.Margin = new System.Windows.Forms.Padding(0);
		this.Password.Name = "Password";
		this.Password.Size = new System.Drawing.Size(214, 21);
		this.Password.TabIndex = 22;
		this.Password.UseSystemPasswordChar = true;
		// 
		// UserName
		// 
		this.UserName.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left) 
            | AnchorStyles.Right)));
		this.UserName.Location = new System.Drawing.Point(87, 35);
		this.UserName.Margin = new System.Windows.Forms.Padding(0);
		this.UserName.Name = "UserName";
		this.UserName.Size = new System.Drawing.Size(214, 21);
		this.UserName.TabIndex = 21;
		// 
		// ProceedButton
		// 
		this.ProceedButton.ForeColor = System.Drawing.Color.Black;
		this.ProceedButton.ImeMode = System.Windows.Forms.ImeMode.NoControl;
		this.ProceedButton.Location = new System.Drawing.Point(76, 287);
		this.ProceedButton.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
		this.ProceedButton.Name = "ProceedButton";
		this.ProceedButton.Size = new System.Drawing.Size(73, 28);
		this.ProceedButton.TabIndex = 30;
		this.ProceedButton.Text = "Connect";
		this.ProceedButton.UseVisualStyleBackColor = true;
		this.ProceedButton.Click += new System.EventHandler(ProceedButton_Click);
		// 
		// NetworkServerLookupWorker
		// 
		this.NetworkServerLookupWorker.DoWork += 
          new DoWorkEventHandler(NetworkServerLookupWorker_DoWork);
		this.NetworkServerLookupWorker.RunWorkerCompleted += 
          new RunWorkerCompletedEventHandler(NetworkServerLookupWorker_RunWorkerCompleted);
		// 
		// ConnectionWorker
		// 
		this.ConnectionWorker.WorkerSupportsCancellation = true;
		this.ConnectionWorker.DoWork += new DoWorkEventHandler(ConnectionWorker_DoWork);
		this.ConnectionWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(delegate(object sender, RunWorkerCompletedEventArgs e)
      {     
        OnConnectionCompleted();

        if (ProceedButton.InvokeRequired)
          this.Invoke(new MethodInvoker(() => ProceedButton.Enabled = true));
        else
          ProceedButton.Enabled = true;

        if (CancelButton.InvokeRequired)
          this.Invoke(new MethodInvoker(() => CancelButton.Enabled = false));
        else
          CancelButton.Enabled = false;

        if (e.Cancelled)
        {          
          OnMessageOccured("Oparation was cancelled by user.");
          return;
        }
       
        if (e.Error != null)
          OnMessageOccured(e.Error.Message);

        if (e.Error != null || connectionSucceeded == null)
          return;

        OnConnection(); 

        StringCollection list = Settings.Default.LastUsedServers;

        if (list == null)
        {
          Settings.Default.LastUsedServers = new StringCollection();
          list = Settings.Default.LastUsedServers;
        }
        
        if (String.IsNullOrEmpty(ServerComboBox.Text))
          return;

        if (list.Contains(ServerComboBox.Text))
          return;

        Settings.Default.LastUsedServers.Add(ServerComboBox.Text);
        Settings.Default.Save(); 
      });
		//
		// ResourceGroup
		//
		this.ResourceGroup.Controls.Add(this.ServerComboBox);
		this.ResourceGroup.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(70)))), ((int)(((byte)(213)))));
		this.ResourceGroup.Location = new System.Drawing.Point(0, -2);
		this.ResourceGroup.Name = "ResourceGroup";
		this.ResourceGroup.Size = new System.Drawing.Size(325, 80);
		this.ResourceGroup.TabIndex = 31;
		this.ResourceGroup.TabStop = false;
		this.ResourceGroup.Text = "1. Specify the source";
		//
		// ConfigurationGroup
		//
		this.ConfigurationGroup.Controls.Add(this.AboutButton);
		this.ConfigurationGroup.Controls.Add(this.waitLabel);
		this.ConfigurationGroup.Controls.Add(this.CancelButton);
		this.ConfigurationGroup.Controls.Add(this.label1);
		this.ConfigurationGroup.Controls.Add(this.RadioWindows);
		this.ConfigurationGroup.Controls.Add(this.ProceedButton);
		this.ConfigurationGroup.Controls.Add(this.RadioSql);
		this.ConfigurationGroup.Controls.Add(this.Panel);
		this.ConfigurationGroup.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(70)))), ((int)(((byte)(213)))));
		this.ConfigurationGroup.Location = new System.Drawing.Point(1, 85);
		this.ConfigurationGroup.Name = "ConfigurationGroup";
		this.ConfigurationGroup.Size = new System.Drawing.Size(325, 335);
		this.ConfigurationGroup.TabIndex = 32;
		this.ConfigurationGroup.TabStop = false;
		this.ConfigurationGroup.Text = "2. Establish connection";
		//
		// AboutButton
		//
		this.AboutButton.ForeColor = System.Drawing.Color.Black;
		this.AboutButton.ImeMode = System.Windows.Forms.ImeMode.NoControl;
		this.AboutButton.Location = new System.Drawing.Point(232, 287);
		this.AboutButton.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
		this.AboutButton.Name = "AboutButton";
		this.AboutButton.Size = new System.Drawing.Size(73, 28);
		this.AboutButton.TabIndex = 33;
		this.AboutButton.Text = "Reset";
		this.AboutButton.UseVisualStyleBackColor = true;
		this.AboutButton.Click += new System.EventHandler(delegate(object sender, EventArgs e)
      {
        OnAboutButtonClicked();
      });
		//
		// waitLabel
		//
		this.waitLabel.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Right)));
		this.waitLabel.AutoSize = true;
		this.waitLabel.Location = new System.Drawing.Point(20, 245);
		this.waitLabel.Margin = new System.Windows.Forms.Padding(24, 0, 3, 0);
		this.waitLabel.Name = "waitLabel";
		this.waitLabel.Size = new System.Drawing.Size(124, 15);
		this.waitLabel.TabIndex = 32;
		this.waitLabel.Text = "Looking for servers...";
		this.waitLabel.Visible = false;
		//
		// CancelButton
		//
		this.CancelButton.Enabled = false;
		this.CancelButton.ForeColor = System.Drawing.Color.Black;
		this.CancelButton.ImeMode = System.Windows.Forms.ImeMode.NoControl;
		this.CancelButton.Location = new System.Drawing.Point(154, 287);
		this.CancelButton.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
		this.CancelButton.Name = "CancelButton";
		this.CancelButton.Size = new System.Drawing.Size(73, 28);
		this.CancelButton.TabIndex = 31;
		this.CancelButton.Text = "Cancel";
		this.CancelButton.UseVisualStyleBackColor = true;
		this.CancelButton.Click += new System.EventHandler(this.CancelButton_Click);
		//
		// flashingTimer
		//
		this.flashingTimer.Interval = 400;
		this.flashingTimer.Tick += new System.EventHandler(flashingTimer_Tick);

      #region Main Panel

      //
      // MainPanel
      //
      this.MainPanel.Controls.Add(this.ResourceGroup);
      this.MainPanel.Controls.Add(this.ConfigurationGroup);      
      this.MainPanel.Dock = System.Windows.Forms.DockStyle.Fill;
      this.MainPanel.Location = new System.Drawing.Point(6, 5);
      this.MainPanel.Name = "MainPanel";
      this.MainPanel.Size = new System.Drawing.Size(339, 438);
      this.MainPanel.TabIndex = 34;

      #endregion Main Panel
		// 
		// ServerConnectionControl
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.BackColor = System.Drawing.Color.White;
		this.Controls.Add(this.MainPanel);
		this.Font = new System.Drawing.Font("Calibri", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
		this.Name = "ServerManager";
		this.Padding = new System.Windows.Forms.Padding(6, 5, 6, 5);
		this.Size = new System.Drawing.Size(351, 448);
		this.Load += new System.EventHandler(LoadServers);
		this.Panel.ResumeLayout(false);
		this.Panel.PerformLayout();
		this.ResourceGroup.ResumeLayout(false);
		this.ConfigurationGroup.ResumeLayout(false);
		this.ConfigurationGroup.PerformLayout();
		this.MainPanel.ResumeLayout(false);
		this.ResumeLayout(false);
	}

    /// <summary>
    /// Runs on Load. Saved names are added as plain strings before the lookup starts, so the
    /// lookup's duplicate check compares discovered instances against them.
    /// </summary>
    void LoadServers(object sender, EventArgs e)
    {
      if (ServerComboBox.InvokeRequired)
      {
        this.Invoke(new MethodInvoker(()=>LoadServers(sender,e)));
        return;
      }

      StringCollection lastUsedServers = Settings.Default.LastUsedServers;
      if (lastUsedServers != null)
      {
        foreach (String s in lastUsedServers)
          ServerComboBox.Items.Add(s);
      }         
        
      NetworkServerLookupWorker.RunWorkerAsync();
    }
   #endregion

    #region Clickhandlers

    /// <summary>
    /// Empty or whitespace server text does nothing. Otherwise it stops and hides the wait blink
    /// before raising the connecting notification and starting the worker.
    /// </summary>
    private void ProceedButton_Click(object sender, EventArgs e)
    {
      if (String.IsNullOrWhiteSpace(ServerComboBox.Text))
        return;

      flashingTimer.Enabled = waitLabel.Visible = false;

      OnConnectionClicked();

      if (ProceedButton.InvokeRequired)
        this.Invoke(new MethodInvoker(()=>ProceedButton.Enabled = false));
      else
        ProceedButton.Enabled = false;

      if (CancelButton.InvokeRequired)
        this.Invoke(new MethodInvoker(()=>CancelButton.Enabled = true));
      else
        CancelButton.Enabled = true;

      ConnectionWorker.RunWorkerAsync();      
    }

    /// <summary>
    /// Runs on the worker thread, so the combo box is read through Invoke. An exception thrown here
    /// reaches the completion handler as e.Error.
    /// </summary>
    private void ConnectionWorker_DoWork(object sender, DoWorkEventArgs e)
    {
      BackgroundWorker bw = sender as BackgroundWorker;

      SqlServerInstance instance = null;
      Exception versionRetrievalException=null;

      this.Invoke(new MethodInvoker(() =>
      {
        // A discovered entry is a SqlServerInstance object; a saved or typed name is only text, so
        // it is resolved with GetServerInstanceByName.
        instance = this.ServerComboBox.SelectedItem as SqlServerInstance
                 ?? SqlHelper.GetServerInstanceByName(this.ServerComboBox.Text);

        SqlConnectionInformation.Instance.ServerInstance = instance;
      }));

      if (instance == null)
        throw new Exception("Unknown SQL Server");

      if (RadioWindows.Checked)
        SqlConnectionInformation.Instance.AuthenticationMode = SqlAuthentication.Windows;
      else
      {
        SqlConnectionInformation.Instance.AuthenticationMode = SqlAuthentication.Sql;
        // The credential fields are read on the UI thread, and the Invoke result is cast back to
        // SqlCredentials.
        SqlConnectionInformation.Instance.Credentials = (SqlCredentials)this.Invoke(new Func<SqlCredentials>(() => new SqlCredentials
          {
            UserName = UserName.Text,
            Password = Password.Text
          }));
      }

      {
        // Fetches the version on its own thread so this worker can keep polling for cancellation.
        // A failure is recorded only when no cancel is pending.
        Thread versionRetrieverThread = new Thread(new ThreadStart(() =>
        {
          try
          {
            SqlConnectionInformation.Instance.ServerVersion = SqlHelper.GetServerVersion();
          }
          catch(Exception ex)
          {
            if (bw != null && !bw.CancellationPending)
              versionRetrievalException = ex;
          }
        }));

        versionRetrieverThread.Start();

        // Busy-waits until the version thread ends. On a cancel request it aborts that thread and
        // sets e.Cancel, so the completion handler reports a cancellation.
        while (versionRetrieverThread.IsAlive)
        {
          if (bw != null && bw.CancellationPending)
          {
            versionRetrieverThread.Abort();
            e.Cancel = true;
          }

          Thread.SpinWait(1);
        }

        // Rethrows here so the failure surfaces as the worker's e.Error.
        if (versionRetrievalException != null)
          throw versionRetrievalException;
      }
    }

    /// <summary>
    /// Only requests cancellation; the polling loop in ConnectionWorker_DoWork acts on it.
    /// </summary>
    private void CancelButton_Click(object sender, EventArgs e)
    {      
      this.ConnectionWorker.CancelAsync();
      
      if (CancelButton.InvokeRequired)
      {
        this.Invoke(new MethodInvoker(()=>CancelButton.Enabled = false));
        return;
      }

      CancelButton.Enabled = false;
    }

    /// <summary>
    /// Fires on both check and uncheck, so the credentials panel stays enabled exactly while SQL
    /// authentication is selected.
    /// </summary>
    private void RadioSql_CheckedChanged(object sender, EventArgs e)
    {
      if (Panel.InvokeRequired)
      {
        EventHandler d = new EventHandler(RadioSql_CheckedChanged);
        object[] paramArr = {sender, e};
        this.Invoke(d, paramArr);
        return;
      }
      Panel.Enabled = RadioSql.Checked;
    }

    private void NetworkServerLookupWorker_DoWork(object sender, DoWorkEventArgs e)
    {
      List<SqlServerInstance> instances = SqlHelper.GetAvailableNetworkInstances();
      e.Result = instances;
    }

    /// <summary>
    /// Instances are added as objects so ConnectionWorker_DoWork can use SelectedItem directly. Any
    /// instance whose ToString equals an existing entry is skipped.
    /// </summary>
    private void NetworkServerLookupWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
    {
      if (ServerComboBox.InvokeRequired)
      {
        this.Invoke(new MethodInvoker(() => NetworkServerLookupWorker_RunWorkerCompleted(sender,e)));
        return;
      }

      if (e.Error != null)
        MessageBox.Show(e.Error.Message, "SqlDoc");

      var instances = e.Result as List<SqlServerInstance>;

      if (instances == null)
        return;

      foreach (var instance in instances)
      {
        if (ServerComboBox.Items.Contains(instance.ToString()))
          continue;

        ServerComboBox.Items.Add(instance);
      }
    }

    /// <summary>
    /// Toggles the label on each 400 ms tick. From hidden with flashCount 0, the label turns
    /// visible on ticks 1, 3, 5 and 7. Tick 7 sees count 6 and visible, so it stops with the label
    /// shown.
    /// </summary>
    private void flashingTimer_Tick(object sender, EventArgs e)
    {
      if (waitLabel.InvokeRequired)
      {
        this.Invoke(new MethodInvoker(() => flashingTimer_Tick(sender,e)));
        return;
      }

      waitLabel.Visible = !waitLabel.Visible;

      if (flashCount > 4 && waitLabel.Visible)
        flashingTimer.Enabled = false;

      flashCount++;
    }

    #endregion Clickhandlers

    #region Invokes

    void OnConnectionClicked()
    {
      if (connectionClicked != null)
        connectionClicked(this, null);
    }

    void OnConnection()
    {
      if (connectionSucceeded != null)
        connectionSucceeded(this, null);
    }

    void OnConnectionCompleted()
    {
      if (connectionCompleted != null)
        connectionCompleted(this, null);
    }

    void OnMessageOccured(String message)
    {
      if (messageOccured != null)
        messageOccured(message, null);
    }

    /// <summary>
    /// Resets the tick count, then starts the blink described in flashingTimer_Tick.
    /// </summary>
    public void StartWaitAnimation(bool connectionState)
    {
      flashCount = 0;
      flashingTimer.Enabled = true;
    }

    void OnAboutButtonClicked()
    {
      if (aboutButtonClicked != null)
        aboutButtonClicked(this, null);
    }
    #endregion

}
