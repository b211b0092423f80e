/*
 * Runs documentation generation on the form's BackgroundWorker and switches the form's controls
 * off and on around it. EditSqlServerExtEnd calls UiThreadStart through Invoke and then starts the
 * worker with the chosen options. DoWork executes the shared Queries list against the server and
 * renders HTML from the results. For CHM and DOCX output it then converts that HTML into a single
 * file. RunWorkerCompleted returns to the UI thread, logs any error, clears the query results and
 * enables the controls again. The handlers share Queries, _objectSelectorStorage and
 * Settings.Default.
 */
using ObjectSelectorComponent;
using ObjectSelectorComponent.Project;
using ObjectSelectorComponent.TreeView;
using SqlDoc.Properties;
using SqlDocQueries;
using SqlDocQueries.Query.Executors;
using SqlDocQueries.Query.Parsers;
using DocumenterTypes;
using DocumenterHtml;
using DocumenterChm;
using DocumenterDocx;
using ErrorLibrary;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using SqlTools;

public sealed partial class MainForm
{
    /// <summary>
    /// Disables every control that can start a connection, refresh, page switch, object edit or
    /// another documentation run while the worker is busy. Cursors go back to Default so that
    /// disabled buttons do not show the hand cursor; UiThreadEnableControlsAfterProcess restores
    /// exactly this set.
    /// </summary>
    private void UiThreadDisableControlsForProcess()
    {
        buttonConnect.Enabled = false;
        buttonRefresh.Enabled = false;
        buttonConnect.Cursor = Cursors.Default;
        buttonRefresh.Cursor = Cursors.Default;
        buttonConfigureImageAndText.Enabled = false;
        buttonConfigureImageAndText.Cursor = Cursors.Default;
        buttonConfigure.Enabled = false;
        buttonConfigure.Cursor = Cursors.Default;
        _connectionSettingsPanel.Enabled = false;
        _serverConnectionControl.Enabled = false;
        buttonEditSelectedObject.Enabled = false;
        buttonDeleteObjectConfiguration.Enabled = false;
        refreshToolStripMenuItem.Enabled = false;
        connectToolStripMenuItem.Enabled = false;
        _objectTreeViewControl.Enabled = false;
    }

    /// <summary>
    /// Runs on the UI thread before RunWorkerAsync; a marquee bar is used because the worker
    /// reports no progress count.
    /// </summary>
    private void UiThreadStart()
    {
        UiThreadDisableControlsForProcess();
        buttonDeleteObjectConfiguration.Enabled = false;
        refreshToolStripMenuItem.Enabled = false;
        ProgressBar.Style = ProgressBarStyle.Marquee;
        toolStripStatusLabel.Text = Resources.InformationDocumentation;
    }

    /// <summary>
    /// Sets every control back to enabled with a hand cursor, whatever the connection state was
    /// before the run.
    /// </summary>
    private void UiThreadEnableControlsAfterProcess()
    {
        buttonConnect.Enabled = true;
        buttonRefresh.Enabled = true;
        buttonConnect.Cursor = Cursors.Hand;
        buttonRefresh.Cursor = Cursors.Hand;
        buttonConfigureImageAndText.Enabled = true;
        buttonConfigureImageAndText.Cursor = Cursors.Hand;
        buttonConfigure.Enabled = true;
        buttonConfigure.Cursor = Cursors.Hand;
        _connectionSettingsPanel.Enabled = true;
        _serverConnectionControl.Enabled = true;
        buttonEditSelectedObject.Enabled = true;
        buttonDeleteObjectConfiguration.Enabled = true;
        refreshToolStripMenuItem.Enabled = true;
        connectToolStripMenuItem.Enabled = true;
        _objectTreeViewControl.Enabled = true;
    }

    /// <summary>
    /// Runs on a worker thread, so it must not touch controls; its only outputs are e.Result,
    /// exceptions, which BackgroundWorker passes to RunWorkerCompleted as e.Error, and the saved
    /// settings.
    /// </summary>
    private void backgroundWorkerSQLTools_DoWork(object sender, DoWorkEventArgs e)
    {
        string masterDbName = Settings.Default.MasterDbName;
        // Each key of the returned map is a documented object; the entry named by
        // DefaultProjectName is dropped from that list but its queries are still passed to the
        // executor.
        Dictionary<string, List<string>> projectData = _objectSelectorStorage.GetQueriesToExecute(true);
        var documentedObjects = projectData.Keys.Select(item => item).Where(item => item != Resources.DefaultProjectName).ToList();
        // Queries run before the options are checked, so a missing argument still costs a full
        // execution; RunWorkerCompleted later calls ClearResults on this same list.
        QueryExecutor.ExecuteAllQueries(Queries, masterDbName, projectData );
        // The options come from the argument given to RunWorkerAsync; a null or differently typed
        // argument throws here and reaches RunWorkerCompleted as e.Error.
        var output = e.Argument as DocumenterOptionsDialog.DocumenterOptions;
        if(output == null)
            throw new ArgumentNullException(Resources.NullObjectParameterErrorMessage, Resources.NullObjectParameterErrorCaption);
        // A random name under the temp path is the staging folder for CHM and DOCX; the HTML
        // branch never uses it.
        var tempDirectoryPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        var outputPath = output.GetOutputDirectory().FullName;
        var resultFileName = output.GetFileName();
        var tempDirectoryInfo = new DirectoryInfo(tempDirectoryPath);
        var outputDirectoryInfo = new DirectoryInfo(outputPath);
        var serverName = SqlConnectionInformation.Instance.ServerInstance.ToString();
        switch (output.GetDocumentationType())
        {
            // HTML goes straight into the output directory together with the copied theme, and
            // that directory becomes the result.
            case DocumentationType.Html:
                var htmlDocumenter = new DocumenterHtml.DocumenterHtml();
                var htmlTheme = new DirectoryInfo(Settings.Default.ThemeFolder);
                Extensions.CopyDirectory(htmlTheme, outputDirectoryInfo);
                string serverVersion = SqlHelper.GetServerVersionFull();
                QueryList queryList = Queries;
                // When Queries is null the pages are not generated, but the theme copy and
                // e.Result are still set.
                if (queryList != null)
                    htmlDocumenter.Document(outputDirectoryInfo, documentedObjects,
                                            serverVersion, ref queryList, serverName, true);
                e.Result = outputDirectoryInfo.FullName;
                break;
            // For CHM the HTML pages and the theme are written into the staging folder, which is
            // then compiled into a single file in the output directory.
            case DocumentationType.Chm:
                var chmDocumenter = new DocumenterHtml.DocumenterHtml();
                var chmTheme = new DirectoryInfo(Settings.Default.ThemeFolder);
                Extensions.CopyDirectory(chmTheme, tempDirectoryInfo);
                string exePath = Path.GetDirectoryName(Application.ExecutablePath);
                // GetDirectoryName returns null for a root path; in that case the two named files
                // are taken from the theme folder instead of the executable's folder.
                if(exePath != null)
                    chmTheme = new DirectoryInfo(exePath);
                Extensions.CopyNamedFile(chmTheme, tempDirectoryInfo, Resources.WindowsXpFramework);
                Extensions.CopyNamedFile(chmTheme, tempDirectoryInfo, Resources.WindowsVistaAndAbove);
                serverVersion = SqlHelper.GetServerVersionFull();
                queryList = Queries;
                if (queryList != null)
                    chmDocumenter.Document(tempDirectoryInfo, documentedObjects,
                                           serverVersion, ref queryList, serverName, true);
                // The compiled file is written into the output directory, which must exist first.
                if (!outputDirectoryInfo.Exists)
                    outputDirectoryInfo.Create();
                // For a file name such as db, the compiled file is the output directory joined
                // with db plus ChmExtensionNotation.
                var hhcFile = new FileInfo(Path.Combine(outputDirectoryInfo.FullName, resultFileName + Resources.ChmExtensionNotation));
                var hhpFile = new FileInfo(Path.Combine(tempDirectoryInfo.FullName, Resources.TempHhpFileName));
                var hhkFile = new FileInfo(Path.Combine(tempDirectoryInfo.FullName, Resources.TempHhkFileNameName));
                var compiler = new DocumenterChm.DocumenterChm();
                // Reads the project and index files that the HTML step left in the staging folder.
                compiler.Document(tempDirectoryInfo, hhcFile, hhpFile, hhkFile, Resources.DialogTitle);
                // Unlike the other two branches, the result here is the staging folder, not the
                // output directory.
                e.Result = tempDirectoryInfo.FullName;
                break;

            // DOCX uses the same HTML generation with the last flag false and then builds the
            // document from the staging folder's contents.
            case DocumentationType.Docx:
                var docxDocumenter = new DocumenterHtml.DocumenterHtml();
                var docxTheme = new DirectoryInfo(Settings.Default.ThemeFolder);
                Extensions.CopyDirectory(docxTheme, tempDirectoryInfo);
                serverVersion = SqlHelper.GetServerVersionFull();
                queryList = Queries;
                if (queryList != null)
                    docxDocumenter.Document(tempDirectoryInfo, documentedObjects,
                                            serverVersion, ref queryList, serverName, false);
                if (!outputDirectoryInfo.Exists)
                    outputDirectoryInfo.Create();
                var docxDocument = new FileInfo(Path.Combine(outputDirectoryInfo.FullName, resultFileName + Resources.DocxExtensionNotation));
                var wrd = new DocumenterDocx.DocumenterDocx(docxDocument.FullName, tempDirectoryInfo, false, true);
                wrd.Document();
                e.Result = outputDirectoryInfo.FullName;
                break;
            default:
                // An unknown type throws before the settings below are saved.
                throw new ArgumentOutOfRangeException();
        }
        // Only reached when no step above threw, so only a successful run remembers the output
        // directory.
        Settings.Default.DocumentationDirectory = output.GetOutputDirectory().FullName;
        Settings.Default.Save();
    }

    /// <summary>
    /// Fires after DoWork returns or throws. The Invoke call runs the block on the UI thread, and
    /// the reset runs in both cases: the status shows the completed message and the controls are
    /// enabled again.
    /// </summary>
    private void backgroundWorkerSQLTools_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
    {
        Invoke(new MethodInvoker(delegate
                                     {
                                         if (e.Error != null)
                                             ErrorLogger.LogAndSendFile(e.Error);
                                         ProgressBar.Style = ProgressBarStyle.Blocks;
                                         toolStripStatusLabel.Text = Resources.InformationDocumentationCompleted;
                                         // Drops the results this run left in the shared list, so
                                         // the next run starts from executing again.
                                         Queries.ClearResults();
                                         UiThreadEnableControlsAfterProcess();
                                     }));
    }
}
