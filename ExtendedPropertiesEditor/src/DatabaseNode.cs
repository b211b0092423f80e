/*
 * Tree node for one SQL Server database that fills itself with a fixed set of folder nodes when
 * expanded. DynamicExpand hands the work to a new thread, which takes the shared
 * ExtendedProperties.Sync lock. It then clears the node and adds the eight folders, each built
 * from the same SMO Database. Every tree change goes through the main form's Invoke, and the tree
 * is disabled while the folders are added.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using ExtendedPropertiesEditor.ServerNodes.Databases.Programmability;
using ExtendedPropertiesEditor.ServerNodes.Databases.Security;
using ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker;
using ExtendedPropertiesEditor.ServerNodes.Databases.Storage;
using ExtendedPropertiesEditor.ServerNodes.Databases.Synonyms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases
{
    public class DatabaseNode : SmoTreeNode, IExpandable
    {
        private readonly Database database;

        public DatabaseNode(Database database)
            : base(true, true, database.Urn, database.Name)
        {
            this.database = database;

            // The "Databases" key picks the image from the ImageList that EditorForm assigns to
            // the tree view, both normally and when selected.
            ImageKey = "Databases";
            SelectedImageKey = "Databases";
        }

        public void DynamicExpand()
        {
            // Runs Expand on a new thread so the tree view's BeforeExpand handler returns at once;
            // the work then waits for the shared lock.
            new Thread(Expand).Start();
        }

        private void Expand()
        {
            // Holding ExtendedProperties.Sync keeps this rebuild from overlapping the other node
            // expansions that lock the same object.
            lock (ExtendedProperties.Sync)
            {
                try
                {
                    // Each tree change is marshalled to the UI thread through Invoke, which waits
                    // until it has run, because WinForms controls may only be touched from the
                    // thread that created them.
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).DisableTree()));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Clear()));
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));

                    // With no database the node stays empty and the tree enabled.
                    if (database == null)
                        return;
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).DisableTree()));

                    // Folders are added one per Invoke in this order: tables, views, synonyms,
                    // programmability, service broker, storage, security, files.
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new ServerNodes.Databases.Tables.TablesNode(database))));
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new ServerNodes.Databases.Views.ViewsNode(database))));
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new SynonymsNode(database))));
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new ProgrammabilityNode(database))));
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new ServiceBrockerNode(database))));
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new StorageNode(database))));
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new SecurityNode(database))));
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new ServerNodes.Databases.Files.FilesNode(database))));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));

                }
                catch (Exception exception)
                {
                    ExceptionHandler.Handle(exception);
                    // Re-enabling has its own try because Invoke can fail here too, and an
                    // exception left unhandled on this worker thread would end the process.
                    try
                    {
                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));
                    }
                    catch (Exception enableException)
                    {
                        ExceptionHandler.Handle(enableException);
                    }
                }
            }
        }
    }
}
