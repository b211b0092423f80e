/*
 * Top folder that, when expanded, lists one DatabaseNode for each database on the connected server
 * whose IsSystemObject is false. The work runs on a new thread under ExtendedProperties.Sync. Each
 * expansion clears the children and adds them again, and every tree change goes through the main
 * form's Invoke.
 */
using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace ExtendedPropertiesEditor.ServerNodes.Databases
{
    public class DatabasesNode : SmoTreeNode, IExpandable
    {
        public DatabasesNode()
            : base(true, false, null, "Databases")
        {

        }

        public void DynamicExpand()
        {
            new Thread(() =>
                {
                    lock (ExtendedProperties.Sync)
                    {
                        try
                        {
                            ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

                            ExtendedProperties.mainForm.Invoke(new MethodInvoker(Nodes.Clear));
                            ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                            ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));
                            // Reads the static ExtendedProperties.Server, which is only set once
                            // Initialize has built the connection.
                            foreach (var database in ExtendedProperties.Server.Databases.Cast<Microsoft.SqlServer.Management.Smo.Database>().Where(db => !db.IsSystemObject))
                            {
                                // Per-iteration copy so each delegate adds its own database.
                                var database1 = database;
                                ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new DatabaseNode(database1))));
                            }
                            ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                        }
                        catch (Exception exception)
                        {
                            // On failure the error is handled and the tree enabled again so it is
                            // not left disabled.
                            ExceptionHandler.Handle(exception);
                            ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                        }
                    }
                }).Start();
        }
    }
}
