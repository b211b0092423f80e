/*
 * Fills a database's "Files" folder with one FileGroupNode per filegroup, only when the folder is
 * expanded. Expanding starts a worker thread that takes the shared ExtendedProperties.Sync lock,
 * clears the old children and adds new ones. Each tree change goes to the UI thread through
 * mainForm.Invoke, wrapped between DisableTree and EnableTree calls. Initialize must already have
 * set mainForm.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Files
{
    /// <summary>
    /// Fixed "Files" folder under a database; expanding lists the database's filegroups.
    /// </summary>
    public class FilesNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// May be null, in which case Expand leaves the folder empty.
        /// </summary>
        private readonly Database database;

        public FilesNode(Database database)
            : base(true, false, null, "Files")
        {
            this.database = database;
        }

        public void DynamicExpand()
        {
            // Returns at once, so the BeforeExpand handler does not block the UI thread while SMO
            // reads the filegroups.
            new Thread(Expand).Start();
        }

        private void Expand()
        {
            lock (ExtendedProperties.Sync)
            {
                try
                {
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).DisableTree()));
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(Nodes.Clear));
                    // Enabled again before the null check, so an early return does not leave the
                    // tree disabled.
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));
                    
                    if (database == null)
                        return;
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).DisableTree()));

                    // With two filegroups, two Invoke calls add two child nodes in collection
                    // order.
                    foreach (FileGroup fileGroup in database.FileGroups)
                    {
                        // Per-iteration copy, so every queued lambda adds its own filegroup.
                        FileGroup fg = fileGroup;
                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new FileGroupNode(fg))));
                    }
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));
                }
                catch (Exception exception)
                {
                    ExceptionHandler.Handle(exception);
                    // Re-enables the tree after a failure at any step, so it is not left disabled.
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));
                }
            }
        }
    }
}
