/*
 * Lists a database's user-defined Service Broker contracts as child nodes and rebuilds them on
 * each expansion. A background thread takes the shared lock and clears the children. It then adds
 * a ContractNode for every contract in Database.ServiceBroker.ServiceContracts whose
 * IsSystemObject is false. Tree changes are passed to the UI thread through the main form's
 * Invoke, and the tree is disabled while contracts are added.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.Threading;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker {
	public class ContractsNode : SmoTreeNode, IExpandable {
        public ContractsNode(Database database) : base(true, false, null, "Services") {
            Database = database;
        }
        public void DynamicExpand() {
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

                        // With no database the thread returns after the clear, leaving an empty,
                        // enabled node.
                        if (Database == null) {
                            return;
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).DisableTree();
                        });
                        // ServiceContracts is cast to ServiceContract so that LINQ can filter it,
                        // and system contracts are skipped. Out of five contracts, two of them
                        // system ones, three nodes are added.
                        foreach (Microsoft.SqlServer.Management.Smo.Broker.ServiceContract contract in Database.ServiceBroker.ServiceContracts.Cast<Microsoft.SqlServer.Management.Smo.Broker.ServiceContract>().Where(a => !a.IsSystemObject))
                        {
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                                Nodes.Add(new ContractNode(contract));
                            });
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
                        });
                    } catch (Exception ex) {
                        // An exception skips the closing EnableTree call, so the tree is enabled here.
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
                        });
                        // The error is reported only after the tree has been re-enabled, so the
                        // tree is usable while the handler runs.
                        ErrorLibrary.ErrorHandler.HandleException(ex);
                    }
                }
            }).Start();
        }
        private readonly Database Database;
	}
}
