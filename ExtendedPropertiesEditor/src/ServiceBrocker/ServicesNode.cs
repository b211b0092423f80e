/*
 * Populates a Services folder with a ServiceNode for each user-created Service Broker service of a
 * database. Expansion starts a worker thread that takes the shared objectDynamicExpand lock,
 * clears the folder and walks the SMO Services collection off the UI thread. Each node is added on
 * the main form through Invoke while the tree is disabled. Errors are logged and the tree is
 * enabled again, and a failure of that last step is logged as well.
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
    public class ServicesNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// Null is allowed; the folder is then emptied and nothing is loaded.
        /// </summary>
        private readonly Database database;

        public ServicesNode(Database database)
            : base(true, false, null, "Services")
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

                    if (this.database == null)
                        return;

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).DisableTree(); }));

                    // Services flagged IsSystemObject are left out. Each Invoke waits for the UI
                    // thread, so the captured item is still the current one when the node is
                    // built.
                    foreach (var item in from BrokerService a in this.database.ServiceBroker.Services where !a.IsSystemObject select a)
                    {
                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                        {
                            this.Nodes.Add(new ServiceNode(item));
                        }));
                    }

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                }
                catch (Exception ex)
                {
                    // Logged, then the tree is enabled again so that it stays usable.
                    ExtendedPropertiesEditor.Classes.MyException.WriteException(ex);
                    // Guarded so that an exception from Invoke is logged rather than left
                    // unhandled on this worker thread.
                    try
                    {
                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                    }
                    catch (Exception enableEx)
                    {
                        ExtendedPropertiesEditor.Classes.MyException.WriteException(enableEx);
                    }
                }
            }
        }
        #endregion
    }
}
