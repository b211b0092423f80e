/*
 * Puts a new SqlTools.ConnectionProperties object into a docked property grid and assigns the same
 * object to SqlHelper.ConnectionPropertiesElement.
 */
using System.Drawing;
using System.Windows.Forms;

public sealed class ConnectionSettingsPanel : UserControl
{
    private System.ComponentModel.IContainer components;
    private PropertyGrid pg_Menu1;

    public ConnectionSettingsPanel()
    {
        InitializeComponent();

        var props = new SqlTools.ConnectionProperties();
        SqlTools.SqlHelper.ConnectionPropertiesElement = props;
        // The property grid writes edits straight into the selected object through its property
        // setters.
        pg_Menu1.SelectedObject = props;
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
        this.pg_Menu1 = new System.Windows.Forms.PropertyGrid();
        this.SuspendLayout();
        // 
        // pg_Menu1
        // 
        this.pg_Menu1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
        this.pg_Menu1.Dock = System.Windows.Forms.DockStyle.Fill;
        this.pg_Menu1.HelpBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
        this.pg_Menu1.LineColor = System.Drawing.Color.FromArgb(((int)(((byte)(211)))), ((int)(((byte)(211)))), ((int)(((byte)(214)))));
        this.pg_Menu1.Location = new System.Drawing.Point(6, 6);
        this.pg_Menu1.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
        this.pg_Menu1.Name = "pg_Menu1";
        this.pg_Menu1.Size = new System.Drawing.Size(601, 586);
        this.pg_Menu1.TabIndex = 1;
        // 
        // ObjectSelectorDlg
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.Controls.Add(this.pg_Menu1);
        this.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
        this.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
        this.Name = "ObjectSelectorDlg";
        this.Padding = new System.Windows.Forms.Padding(6);
        this.Size = new System.Drawing.Size(613, 598);
        this.ResumeLayout(false);

    }
}
