/*
 * Fills a Remote Service Bindings folder with one RemoteServiceBindingNode per binding in the
 * database's Service Broker, doing the SMO work on a new thread started by DynamicExpand. The
 * thread body, written inline as an anonymous delegate, takes the shared objectDynamicExpand lock
 * and clears the folder. It then adds each binding through Invoke on the main form while the tree
 * is disabled. Any failure is logged and the tree is re-enabled.
 */
using System;

using System.Windows.Forms;
using System.Threading;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo.Broker;
using ExtendedPropertiesEditor;
using ExtendedPropertiesEditor.ServerNodes.Databases;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker
{
    public class RemoteServiceBindingsNode : SmoTreeNode, IExpandable
    {
        private readonly Database database;

        public RemoteServiceBindingsNode(Database database)
            : base(true, false, null, "Remote Service Bindings")
        {
            this.database = database;
        }

        #region Члены IExpandable

        public void DynamicExpand()
        {
            var thread = new Thread(delegate()
            {
                // Serializes this expansion with every other one that uses the same lock object.
                lock (ExtendedProperties.objectDynamicExpand)
                {
                    try
                    {
                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).DisableTree(); }));

                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                        {
                            this.Nodes.Clear();
                        }));

                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));

                        // The early return still leaves the tree enabled, because EnableTree ran
                        // just before this check.
                        if (this.database == null)
                            return;

                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).DisableTree(); }));

                        // Every binding in the collection is added; unlike the queue and service
                        // folders, there is no IsSystemObject filter.
                        foreach (RemoteServiceBinding item in this.database.ServiceBroker.RemoteServiceBindings)
                        {
                            ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                            {
                                this.Nodes.Add(new RemoteServiceBindingNode(item));
                            }));
                        }

                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                    }
                    catch (Exception ex)
                    {
                        // Errors are logged and the tree is enabled again.
                        ExtendedPropertiesEditor.Classes.MyException.WriteException(ex);
                        // A failing re-enable call is logged instead of escaping the thread, where
                        // an unhandled exception would end the process.
                        try
                        {
                            ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                        }
                        catch (Exception inner)
                        {
                            ExtendedPropertiesEditor.Classes.MyException.WriteException(inner);
                        }
                    }
                }
            });

            thread.Start();
        }
        #endregion
    }
}
