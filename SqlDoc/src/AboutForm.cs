using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

public sealed class AboutForm : Form
{
    private IContainer components;
    private SplitContainer splitContainer1;
    private Label versionLabel;
    private Label descriptionLabel;
    private Label copyrightLabel;
    private PictureBox logoPictureBox;
    private PictureBox iconPictureBox;

    public AboutForm()
    {
        InitializeComponent();
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Both icons come from the form's resource file, and the logo comes from Resources2.
    /// </summary>
    private void InitializeComponent()
    {
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AboutForm));
        this.splitContainer1 = new System.Windows.Forms.SplitContainer();
        this.iconPictureBox = new System.Windows.Forms.PictureBox();
        this.logoPictureBox = new System.Windows.Forms.PictureBox();
        this.versionLabel = new System.Windows.Forms.Label();
        this.copyrightLabel = new System.Windows.Forms.Label();
        this.descriptionLabel = new System.Windows.Forms.Label();
        ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
        this.splitContainer1.Panel1.SuspendLayout();
        this.splitContainer1.Panel2.SuspendLayout();
        this.splitContainer1.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.iconPictureBox)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.logoPictureBox)).BeginInit();
        this.SuspendLayout();
        // 
        // splitContainer1
        // 
        this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
        this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
        this.splitContainer1.Location = new System.Drawing.Point(0, 0);
        this.splitContainer1.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
        this.splitContainer1.Name = "splitContainer1";
        this.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
        this.splitContainer1.Panel1.BackColor = System.Drawing.SystemColors.Window;
        this.splitContainer1.Panel1.Controls.Add(this.iconPictureBox);
        this.splitContainer1.Panel1.Controls.Add(this.logoPictureBox);
        this.splitContainer1.Panel1.Controls.Add(this.versionLabel);
        this.splitContainer1.Panel2.Controls.Add(this.copyrightLabel);
        this.splitContainer1.Panel2.Controls.Add(this.descriptionLabel);
        this.splitContainer1.Size = new System.Drawing.Size(583, 290);
        this.splitContainer1.SplitterDistance = 95;
        this.splitContainer1.TabIndex = 1;
        // 
        // iconPictureBox
        // 
        this.iconPictureBox.Image = ((System.Drawing.Image)(resources.GetObject("iconPictureBox.Image")));
        this.iconPictureBox.Location = new System.Drawing.Point(487, 9);
        this.iconPictureBox.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
        this.iconPictureBox.Name = "iconPictureBox";
        this.iconPictureBox.Size = new System.Drawing.Size(74, 76);
        this.iconPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
        this.iconPictureBox.TabIndex = 3;
        this.iconPictureBox.TabStop = false;
        // 
        // logoPictureBox
        // 
        this.logoPictureBox.Image = Resources2.LoadBitmap7();
        this.logoPictureBox.Location = new System.Drawing.Point(14, 14);
        this.logoPictureBox.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
        this.logoPictureBox.Name = "logoPictureBox";
        this.logoPictureBox.Size = new System.Drawing.Size(350, 48);
        this.logoPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
        this.logoPictureBox.TabIndex = 2;
        this.logoPictureBox.TabStop = false;
        // 
        // versionLabel
        // 
        this.versionLabel.AutoSize = true;
        this.versionLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
        this.versionLabel.Location = new System.Drawing.Point(14, 73);
        this.versionLabel.Name = "versionLabel";
        this.versionLabel.Size = new System.Drawing.Size(83, 13);
        this.versionLabel.TabIndex = 1;
        this.versionLabel.Text = "Version";
        // 
        // copyrightLabel
        // 
        this.copyrightLabel.AutoSize = true;
        this.copyrightLabel.Location = new System.Drawing.Point(14, 130);
        this.copyrightLabel.Name = "copyrightLabel";
        this.copyrightLabel.Size = new System.Drawing.Size(285, 30);
        this.copyrightLabel.TabIndex = 2;
        this.copyrightLabel.Text = "Copyright";
        // 
        // descriptionLabel
        // 
        this.descriptionLabel.AutoSize = true;
        this.descriptionLabel.Location = new System.Drawing.Point(14, 14);
        this.descriptionLabel.Name = "descriptionLabel";
        this.descriptionLabel.Size = new System.Drawing.Size(154, 45);
        this.descriptionLabel.TabIndex = 0;
        this.descriptionLabel.Text = "SqlDoc";
        // 
        // AboutForm
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(583, 290);
        this.Controls.Add(this.splitContainer1);
        this.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
        this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
        this.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "AboutForm";
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
        this.Text = "About";
        this.splitContainer1.Panel1.ResumeLayout(false);
        this.splitContainer1.Panel1.PerformLayout();
        this.splitContainer1.Panel2.ResumeLayout(false);
        this.splitContainer1.Panel2.PerformLayout();
        ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
        this.splitContainer1.ResumeLayout(false);
        ((System.ComponentModel.ISupportInitialize)(this.iconPictureBox)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.logoPictureBox)).EndInit();
        this.ResumeLayout(false);
    }
}
