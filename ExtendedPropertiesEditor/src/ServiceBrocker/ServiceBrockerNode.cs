/*
 * Builds the Service Broker folder of a database in the editor tree. Expanding it adds seven
 * subfolders, for message types, contracts, queues, services, routes, remote service bindings and
 * broker priorities, and each one gets the same Database. It does no SMO enumeration itself; the
 * message type, queue, service, route and binding folders load their own items only when they are
 * expanded in turn. The work runs on a thread started by DynamicExpand, under the shared
 * objectDynamicExpand lock, and every tree change is made on the UI thread through Invoke.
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
    public class ServiceBrockerNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// Passed unchanged to every subfolder. When it is null, expansion clears this node and
        /// adds no subfolders.
        /// </summary>
        private readonly Database database;

        public ServiceBrockerNode(Database database)
            : base(true, false, null, "Service Brocker")
        {
            this.database = database;
        }

        #region Члены IExpandable

        public void DynamicExpand()
        {
            // The caller is not blocked; the subfolders appear once the worker thread gets the
            // lock.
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
                        // Clearing before adding means a second expansion replaces the seven
                        // subfolders instead of adding another seven.
                        this.Nodes.Clear();
                    }));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));

                    // Returning here skips the second DisableTree, so the tree stays enabled.
                    if (this.database == null)
                        return;

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).DisableTree(); }));

                    // Subfolders are added one Invoke at a time in this fixed order, which is the
                    // order they appear in under the node.
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                    {
                        this.Nodes.Add(new MessageTypesNode(this.database));
                    }));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                    {
                        this.Nodes.Add(new ContractsNode(this.database));
                    }));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                    {
                        this.Nodes.Add(new QueuesNode(this.database));
                    }));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                    {
                        this.Nodes.Add(new ServicesNode(this.database));
                    }));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                    {
                        this.Nodes.Add(new RoutesNode(this.database));
                    }));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                    {
                        this.Nodes.Add(new RemoteServiceBindingsNode(this.database));
                    }));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                    {
                        this.Nodes.Add(new BrokerPrioritiesNode(this.database));
                    }));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                }
                catch (Exception ex)
                {
                    // The tree is enabled again if a folder constructor throws after DisableTree.
                    ExtendedPropertiesEditor.Classes.MyException.WriteException(ex);
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                }
            }
        }
        #endregion
    }
}
