using System.Windows.Forms;

partial class DocumenterOptionsDialog
{
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    /// <summary> 
    /// Clean up any resources being used.
    /// </summary>
    /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    #region Windows Form Designer generated code

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DocumenterOptionsDialog));
        this.dir_FolderBrowserDlg = new System.Windows.Forms.FolderBrowserDialog();
        this.gr_ExportFormat = new System.Windows.Forms.GroupBox();
        this.nam_TextBox = new System.Windows.Forms.TextBox();
        this.lbl_sql_restore_documentation_onedit = new System.Windows.Forms.Label();
        this.rbCHM = new System.Windows.Forms.RadioButton();
        this.rbDocX = new System.Windows.Forms.RadioButton();
        this.rb_RAW = new System.Windows.Forms.RadioButton();
        this.button3 = new System.Windows.Forms.Button();
        this.grp_Path = new System.Windows.Forms.GroupBox();
        this.dir_TextBox = new System.Windows.Forms.TextBox();
        this.btnFolder = new System.Windows.Forms.Button();
        this.btn_OK = new System.Windows.Forms.Button();
        this.gr_ExportFormat.SuspendLayout();
        this.grp_Path.SuspendLayout();
        this.SuspendLayout();
        // 
        // gr_ExportFormat
        // 
        this.gr_ExportFormat.Controls.Add(this.nam_TextBox);
        this.gr_ExportFormat.Controls.Add(this.lbl_sql_restore_documentation_onedit);
        this.gr_ExportFormat.Controls.Add(this.rbCHM);
        this.gr_ExportFormat.Controls.Add(this.rbDocX);
        this.gr_ExportFormat.Controls.Add(this.rb_RAW);
        this.gr_ExportFormat.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(70)))), ((int)(((byte)(213)))));
        resources.ApplyResources(this.gr_ExportFormat, "gr_ExportFormat");
        this.gr_ExportFormat.Name = "gr_ExportFormat";
        this.gr_ExportFormat.TabStop = false;
        // 
        // nam_TextBox
        // 
        resources.ApplyResources(this.nam_TextBox, "nam_TextBox");
        this.nam_TextBox.Name = "nam_TextBox";
        this.nam_TextBox.Validating += new System.ComponentModel.CancelEventHandler(this.nam_TextBox_Validating);
        // 
        // lbl_sql_restore_documentation_onedit
        // 
        resources.ApplyResources(this.lbl_sql_restore_documentation_onedit, "lbl_sql_restore_documentation_onedit");
        this.lbl_sql_restore_documentation_onedit.ForeColor = System.Drawing.SystemColors.ControlText;
        this.lbl_sql_restore_documentation_onedit.Name = "lbl_sql_restore_documentation_onedit";
        // 
        // rbCHM
        // 
        resources.ApplyResources(this.rbCHM, "rbCHM");
        this.rbCHM.ForeColor = System.Drawing.SystemColors.ControlText;
        this.rbCHM.Name = "rbCHM";
        this.rbCHM.UseVisualStyleBackColor = true;
        this.rbCHM.CheckedChanged += new System.EventHandler(this.rbCHM_Select);
        // 
        // rbDocX
        // 
        resources.ApplyResources(this.rbDocX, "rbDocX");
        this.rbDocX.ForeColor = System.Drawing.SystemColors.ControlText;
        this.rbDocX.Name = "rbDocX";
        this.rbDocX.UseVisualStyleBackColor = true;
        this.rbDocX.CheckedChanged += new System.EventHandler(this.rbDocX_Select);
        // 
        // rb_RAW
        // 
        resources.ApplyResources(this.rb_RAW, "rb_RAW");
        this.rb_RAW.Checked = true;
        this.rb_RAW.ForeColor = System.Drawing.SystemColors.ControlText;
        this.rb_RAW.Name = "rb_RAW";
        this.rb_RAW.TabStop = true;
        this.rb_RAW.UseVisualStyleBackColor = true;
        this.rb_RAW.CheckedChanged += new System.EventHandler(this.rbRAW_Select);
        // 
        // button3
        // 
        resources.ApplyResources(this.button3, "button3");
        this.button3.DialogResult = System.Windows.Forms.DialogResult.Cancel;
        this.button3.Name = "button3";
        this.button3.UseVisualStyleBackColor = true;
        this.button3.Click += new System.EventHandler(this.button3_Click);
        // 
        // grp_Path
        // 
        this.grp_Path.Controls.Add(this.dir_TextBox);
        this.grp_Path.Controls.Add(this.btnFolder);
        this.grp_Path.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(70)))), ((int)(((byte)(213)))));
        resources.ApplyResources(this.grp_Path, "grp_Path");
        this.grp_Path.Name = "grp_Path";
        this.grp_Path.TabStop = false;
        // 
        // dir_TextBox
        // 
        resources.ApplyResources(this.dir_TextBox, "dir_TextBox");
        this.dir_TextBox.Name = "dir_TextBox";
        // 
        // btnFolder
        // 
        resources.ApplyResources(this.btnFolder, "btnFolder");
        this.btnFolder.ForeColor = System.Drawing.SystemColors.ControlText;
        this.btnFolder.Name = "btnFolder";
        this.btnFolder.UseVisualStyleBackColor = true;
        this.btnFolder.Click += new System.EventHandler(this.btnFolder_Click);
        // 
        // btn_OK
        // 
        resources.ApplyResources(this.btn_OK, "btn_OK");
        this.btn_OK.Name = "btn_OK";
        this.btn_OK.UseVisualStyleBackColor = true;
        this.btn_OK.Click += new System.EventHandler(this.btn_OK_Click);
        // 
        // ExportFormatDlg
        // 
        resources.ApplyResources(this, "$this");
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.Controls.Add(this.gr_ExportFormat);
        this.Controls.Add(this.button3);
        this.Controls.Add(this.grp_Path);
        this.Controls.Add(this.btn_OK);
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "ExportFormatDlg";
        this.ShowInTaskbar = false;
        this.Load += new System.EventHandler(this.ExportFormatDlg_Load);
        this.gr_ExportFormat.ResumeLayout(false);
        this.gr_ExportFormat.PerformLayout();
        this.grp_Path.ResumeLayout(false);
        this.grp_Path.PerformLayout();
        this.ResumeLayout(false);

    }

    #endregion

    private FolderBrowserDialog dir_FolderBrowserDlg;
    private GroupBox gr_ExportFormat;
    private TextBox nam_TextBox;
    private Label lbl_sql_restore_documentation_onedit;
    private RadioButton rbCHM;
    private RadioButton rbDocX;
    private RadioButton rb_RAW;
    private GroupBox grp_Path;
    private TextBox dir_TextBox;
    private Button btnFolder;
    private Button btn_OK;
    private Button button3;
}
