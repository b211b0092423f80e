namespace ObjectSelectorComponent.TreeView
{
    partial class ObjectTreeViewControl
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

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tvObjects = new ObjectTreeView();
            this.SuspendLayout();
            // 
            // tvObjects
            // 
            this.tvObjects.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tvObjects.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.tvObjects.CheckBoxes = true;
            this.tvObjects.Font = new System.Drawing.Font(ResourceStrings.cz(-1082703001), 11F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.tvObjects.Location = new System.Drawing.Point(7, 12);
            this.tvObjects.Margin = new System.Windows.Forms.Padding(2, 4, 2, 2);
            this.tvObjects.Name = ResourceStrings.cz(-1082703096);
            this.tvObjects.Size = new System.Drawing.Size(334, 238);
            this.tvObjects.TabIndex = 0;
            // 
            // ObjectTreeViewControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.Controls.Add(this.tvObjects);
            this.Margin = new System.Windows.Forms.Padding(2, 4, 2, 2);
            this.Name = ResourceStrings.cz(-1082703082);
            this.Padding = new System.Windows.Forms.Padding(5);
            this.Size = new System.Drawing.Size(348, 257);
            this.ResumeLayout(false);
        }

        #endregion

        private ObjectTreeView tvObjects;
    }
}
