/*
 * Collects the export choices: format (raw, DocX or CHM), output directory and documentation name.
 * Load fills the directory box first. GetOptions shows the form modally. The OK handler checks the
 * inputs, may empty the target directory, and closes with OK. Only then does GetOptions pack the
 * controls' values into a DocumenterOptions. The radio handlers show the name field for formats
 * that need a name and hide it for raw.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DocumenterTypes;

public sealed partial class DocumenterOptionsDialog : Form
{
    public DocumenterOptionsDialog()
    {
        InitializeComponent();
    }

    /// <summary>
    /// The saved DocumentationDirectory setting wins. If it is null or empty, the default is
    /// "_Documentation" inside the user's Personal folder, for example Documents\_Documentation.
    /// </summary>
    private void ExportFormatDlg_Load(object sender, EventArgs e)
    {
        var file = SqlDoc.Properties.Settings.Default.DocumentationDirectory;
        if (!string.IsNullOrEmpty(file))
        {
            dir_TextBox.Text = file;
        }
        else
        {
            var defFile = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.Personal),
                "_Documentation"
            );

            dir_TextBox.Text = defFile;
        }
    }

    /// <summary>
    /// Opens the dialog and returns the dialog result in the form of a
    /// structured variable with all the intended export information.
    /// </summary>
    /// <returns>
    /// The file or directory result indicated in the dialog.</returns>
    internal DocumenterOptions GetOptions()
    {
        // Any close other than OK returns null, including the cancel button and the window's close
        // box, so callers must test for null.
        if (ShowDialog() != DialogResult.OK)
        {
            return null;
        }

        //...form was closed via the OK button...
        var exportType = DocumentationType.Customized;
        // The radio buttons share one group box, so at most one of them is checked. Customized is
        // kept when raw is checked and neither test matches.
        if (rbDocX.Checked) exportType = DocumentationType.DocX;
        if (rbCHM.Checked) exportType = DocumentationType.Chm;

        // Both values are read as typed. The name may be empty for raw, and the directory may not
        // exist if the user chose to continue anyway.
        var exportTarget = dir_TextBox.Text;
        var exportName = nam_TextBox.Text;

        var result = new DocumenterOptions();
        result.SetDocumentationType(exportType);
        // Creating a DirectoryInfo does not require the directory to exist.
        result.SetOutputDirectory(new DirectoryInfo(exportTarget));
        result.SetFileName(exportName);
        return result;
    }

    /// <summary>
    /// The checks run in order: empty directory, missing name for a non-raw format, nonexistent
    /// directory, then non-empty directory. Each failed check or declined prompt returns early and
    /// leaves the dialog open with no result set.
    /// </summary>
    private void btn_OK_Click(object sender, EventArgs e)
    {
        string dirName = dir_TextBox.Text ?? string.Empty;
        if (string.IsNullOrWhiteSpace(dirName))
        {
            MessageBox.Show("Please select the destination directory.", "Export Format",
                MessageBoxButtons.OK, MessageBoxIcon.Information);
            return;
        }
        if (!rb_RAW.Checked && string.IsNullOrWhiteSpace(nam_TextBox.Text))
        {
            MessageBox.Show("Please enter a name for the documentation.", "Documentation Name",
                MessageBoxButtons.OK, MessageBoxIcon.Information);
            return;
        }

        // A missing directory is accepted but not created here. Closing at this point skips the
        // emptiness check and the deletion below.
        if (!Directory.Exists(dirName))
        {
            var result = MessageBox.Show("The destination directory does not exist. Do you want to continue?",
                "Directory Not Found",
                MessageBoxButtons.YesNo, MessageBoxIcon.Information);
            if (result != DialogResult.Yes) return;

            DialogResult = DialogResult.OK;
            Close();
            return;
        }

        var exDir = new DirectoryInfo(dirName);

        // The && operator only shows the confirmation when IsEmpty returns false, and answering No
        // keeps the dialog open.
        if (!exDir.IsEmpty() &&
            MessageBox.Show("The destination directory is not empty and its contents will be deleted. Do you want to continue?",
            "Directory In Use",
            MessageBoxButtons.YesNo, MessageBoxIcon.Information) != DialogResult.Yes)
        {
            return;
        }

        // Repeats until DeleteContents returns without throwing. Any exception asks the user to
        // retry, and No returns without closing.
        var stop = true;
        while (stop)
        {
            try
            {
                exDir.DeleteContents();
                stop = false;
            }
            catch (Exception)
            {
                var result = MessageBox.Show("The destination directory is locked. Do you want to try again?",
                "Locking Detected",
                MessageBoxButtons.YesNo, MessageBoxIcon.Information);

                if (result != DialogResult.Yes) return;
            }
        }

        // Setting DialogResult on a modal form ends ShowDialog with OK, which is what GetOptions
        // checks.
        DialogResult = DialogResult.OK;
        Close();
    }

    /// <summary>
    /// The browser starts at the current text only if that text names an existing directory. A
    /// chosen path replaces the text only if it exists.
    /// </summary>
    private void btnFolder_Click(object sender, EventArgs e)
    {
        var dir = string.Empty;
        if (!string.IsNullOrEmpty(dir_TextBox.Text) &&
            Directory.Exists(dir_TextBox.Text))
        {
            var topDir = new DirectoryInfo(dir_TextBox.Text);
            dir_FolderBrowserDlg.SelectedPath = topDir.FullName;
        }

        var showResult = dir_FolderBrowserDlg.ShowDialog();
        if (showResult != DialogResult.OK)
            return;

        dir = dir_FolderBrowserDlg.SelectedPath;

        if (!string.IsNullOrEmpty(dir) && Directory.Exists(dir))
            dir_TextBox.Text = dir;
    }

    /// <summary>
    /// Raw output needs no name, so the label and the name box are hidden. rb_RAW.Checked is set in
    /// InitializeComponent before this handler is attached, so the handler does not run at startup,
    /// and the first visibility of these controls comes from the applied resources.
    /// </summary>
    private void rbRAW_Select(object sender, EventArgs e)
    {
        Invoke(new MethodInvoker(
           () =>
           {
               lbl_sql_restore_documentation_onedit.Visible = false;
               nam_TextBox.Visible = false;
           }));
    }

    /// <summary>
    /// DocX needs a name, so the name field is shown and focused.
    /// </summary>
    private void rbDocX_Select(object sender, EventArgs e)
    {
        Invoke(new MethodInvoker(
           () =>
           {
               lbl_sql_restore_documentation_onedit.Visible = true;
               nam_TextBox.Visible = true;
               nam_TextBox.Focus();
           }));
    }

    /// <summary>
    /// Same as the DocX handler, because CHM also needs a name.
    /// </summary>
    private void rbCHM_Select(object sender, EventArgs e)
    {
        Invoke(new MethodInvoker(
           () =>
           {
               lbl_sql_restore_documentation_onedit.Visible = true;
               nam_TextBox.Visible = true;
               nam_TextBox.Focus();
           }));
    }

    /// <summary>
    /// Cancels validation when the name contains any character from Path.GetInvalidFileNameChars,
    /// for example ':' in "my:doc" on Windows. Cancelling keeps focus in the box, and no message is
    /// shown.
    /// </summary>
    private void nam_TextBox_Validating(object sender, System.ComponentModel.CancelEventArgs e)
    {
        var nameText = nam_TextBox.Text;
        foreach (var c in Path.GetInvalidFileNameChars().Where(nameText.Contains))
        {
            e.Cancel = true;
        }
    }

    /// <summary>
    /// The button's DialogResult is already Cancel in the designer, so either assignment ends
    /// ShowDialog with Cancel and GetOptions returns null.
    /// </summary>
    private void button3_Click(object sender, EventArgs e)
    {
        DialogResult = DialogResult.Cancel;
    }

    /// <summary>
    /// A plain holder with get/set pairs. Until GetOptions sets them, the directory and name are
    /// null and the type is the enum's zero value.
    /// </summary>
    internal sealed class DocumenterOptions
    {
        private DirectoryInfo m_Directory;
        private DocumentationType m_Type;
        private string m_Name;

        public DocumenterOptions()
        {
            return;
        }

        public DirectoryInfo GetOutputDirectory()
        {
            return m_Directory;
        }

        public void SetOutputDirectory(DirectoryInfo value)
        {
            m_Directory = value;
        }

        public DocumentationType GetDocumentationType()
        {
            return m_Type;
        }

        public void SetDocumentationType(DocumentationType value)
        {
            m_Type = value;
        }

        public string GetFileName()
        {
            return m_Name;
        }

        public void SetFileName(string value)
        {
            m_Name = value;
        }
    }
}
