/*
 * Lists the user-created Service Broker queues of a database as QueueNode children of a Queues
 * folder, loading them on a worker thread when the folder is expanded. The tree is disabled around
 * each batch of changes and re-enabled afterwards, and the Nodes edits themselves run on the UI
 * thread through Invoke. The shared objectDynamicExpand lock keeps this expansion from overlapping
 * with others that take it.
 */
using System;
using System.Linq;

using System.Windows.Forms;
using System.Threading;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo.Broker;
using ExtendedPropertiesEditor;
using ExtendedPropertiesEditor.ServerNodes.Databases;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker
{
    public class QueuesNode : SmoTreeNode, IExpandable
    {
        private readonly Database database;

        public QueuesNode(Database database)
            : base(true, false, null, "Queues")
        {
            this.database = database;
        }

        #region Члены IExpandable

        public void DynamicExpand()
        {
            var thread = new Thread(DynamicExpandImplementation);

            thread.Start();
        }

        private void DynamicExpandImplementation()
        {
            // The lock is held across all the Invoke calls, so a second expansion waits until this
            // one has finished filling the tree.
            lock (ExtendedProperties.objectDynamicExpand)
            {
                try
                {
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).DisableTree(); }));
                    
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                    {
                        // This runs even when database is null, so a folder without a database
                        // always ends up empty rather than keeping old children.
                        this.Nodes.Clear();
                    }));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));

                    if (this.database == null)
                        return;

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).DisableTree(); }));

                    // Queues whose IsSystemObject is true are skipped. The SMO collection is read
                    // here on the worker thread, not inside the UI delegate.
                    foreach (var item in from ServiceQueue a in this.database.ServiceBroker.Queues where !a.IsSystemObject select a)
                    {
                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                        {
                            this.Nodes.Add(new QueueNode(item));
                        }));
                    }

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                }
                catch (Exception ex)
                {
                    // After a failure the tree is enabled again so the UI stays usable.
                    ExtendedPropertiesEditor.Classes.MyException.WriteException(ex);
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                }
            }
        }
        #endregion
    }
}
