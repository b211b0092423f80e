/*
 * Loads the routes of a database's Service Broker into a Routes folder as RouteNode children when
 * the folder is expanded. DynamicExpand starts a thread whose inline body holds the shared
 * objectDynamicExpand lock and reads the SMO Routes collection off the UI thread. It hands each
 * node to the main form through Invoke and keeps the tree disabled while nodes are being changed.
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
    public class RoutesNode : SmoTreeNode, IExpandable
    {
        private readonly Database database;

        public RoutesNode(Database database)
            : base(true, false, null, "Routes")
        {
            this.database = database;
        }

        #region Члены IExpandable

        public void DynamicExpand()
        {
            var thread = new Thread(delegate()
            {
                lock (ExtendedProperties.objectDynamicExpand)
                {
                    try
                    {
                        // DisableTree and EnableTree go through Invoke so that they run on the UI
                        // thread that owns the tree.
                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).DisableTree(); }));

                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                        {
                            this.Nodes.Clear();
                        }));

                        // The tree is enabled between clearing and loading, so a null database
                        // leaves it usable after the return below.
                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));

                        if (this.database == null)
                            return;

                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).DisableTree(); }));

                        // All routes in the collection are listed. Each blocking Invoke adds one
                        // node before the loop reads the next, which keeps collection order.
                        foreach (ServiceRoute item in this.database.ServiceBroker.Routes)
                        {
                            ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                            {
                                this.Nodes.Add(new RouteNode(item));
                            }));
                        }

                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                    }
                    catch (Exception ex)
                    {
                        // Logged, and the tree is re-enabled in case this path is taken after
                        // DisableTree.
                        ExtendedPropertiesEditor.Classes.MyException.WriteException(ex);
                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                    }
                }
            });

            thread.Start();
        }
        #endregion
    }
}
