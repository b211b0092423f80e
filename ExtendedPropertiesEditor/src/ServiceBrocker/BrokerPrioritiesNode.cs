/*
 * Shows a database's Service Broker priorities as child nodes, built when the node is expanded. A
 * new thread takes the shared lock, clears the old children, then walks
 * Database.ServiceBroker.Priorities and adds a BrokerPriorityNode for each, with no filtering. All
 * tree changes are passed to the UI thread with Invoke. The tree is disabled while the priorities
 * are added, then re-enabled when they are done or after an error.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker {
	public class BrokerPrioritiesNode : SmoTreeNode, IExpandable {
        public BrokerPrioritiesNode(Database database) : base(true, false, null, "Broker Priorities") {
            Database = database;
        }
        public void DynamicExpand() {
            // DynamicExpand returns before any child exists, so callers must not expect Nodes to
            // be filled when it returns.
            new Thread(() => {
                lock (ExtendedProperties.globalObject) {
                    try {
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).DisableTree();
                        });
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            Nodes.Clear();
                        });
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
                        });

                        // This is checked after the clear, so a node without a database ends up
                        // empty and enabled.
                        if (Database == null) {
                            return;
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).DisableTree();
                        });
                        // The priorities are reached through Database.ServiceBroker, which is read
                        // on the worker thread rather than the UI thread.
                        foreach (Microsoft.SqlServer.Management.Smo.Broker.BrokerPriority priority in Database.ServiceBroker.Priorities)
                        {
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                                Nodes.Add(new BrokerPriorityNode(priority));
                            });
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
                        });
                    } catch (Exception ex) {
                        // A failure partway through leaves the nodes already added in place and
                        // re-enables the tree.
                        ErrorLibrary.ErrorHandler.HandleException(ex);
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
                        });
                    }
                }
            }).Start();
        }
        private readonly Database Database;
	}
}
