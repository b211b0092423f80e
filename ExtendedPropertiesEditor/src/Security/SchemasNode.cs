/*
 * Lists a database's schemas as children and rebuilds them each time the node is expanded.
 * DynamicExpand hands the work to a new thread that holds the shared lock for the whole rebuild.
 * The thread clears the old children, so repeated expansion never duplicates them, and adds one
 * SchemaNode for each entry in Database.Schemas. Each tree change is passed to the UI thread with
 * Invoke, which waits for the change to finish before the thread goes on.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Security {
	public class SchemasNode : SmoTreeNode, IExpandable {
        /// <summary>
        /// The database may be null; that case is only checked when the node expands.
        /// </summary>
        public SchemasNode(Database database) : base(true, false, null, "Schemas") {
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

                        if (Database == null) {
                            return;
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).DisableTree();
                        });
                        // The enumeration runs on the worker thread, so any server access the
                        // collection needs does not block the UI. Only the single Add is passed to
                        // the UI thread, which makes one round-trip per schema.
                        foreach (Schema schema in Database.Schemas)
                        {
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                                Nodes.Add(new SchemaNode(schema));
                            });
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
                        });
                    } catch (Exception ex) {
                        // If the failure happens after DisableTree, the tree is enabled again
                        // here.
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
