/*
 * Lists a database's roles as child tree nodes, which are built on a background thread when the
 * node is expanded. DynamicExpand starts a thread that takes the shared lock, clears the children,
 * then adds one RoleNode for each entry in Database.Roles. Every tree change is passed to the main
 * form through Invoke. The tree is disabled around each group of changes and re-enabled
 * afterwards, on the null-database and exception paths as well, so nobody can use it halfway
 * through a rebuild.
 */
using System;
using System.Threading;
using Microsoft.SqlServer.Management.Smo;
using System.Windows.Forms;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Security {
    public class DatabaseRolesNode : SmoTreeNode, IExpandable {
        /// <summary>
        /// Passes no Urn and a fixed label; the two flags are the reverse of those RoleNode passes.
        /// </summary>
        public DatabaseRolesNode(Database database) : base(true, false, null, "Database Roles") {
            Database = database;
        }
        public void DynamicExpand() {
            // Returns at once, and the children appear later. For a database with three roles the
            // thread makes eight Invoke calls: disable, clear, enable, disable, three adds,
            // enable.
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
                        foreach (DatabaseRole role in Database.Roles)
                        {
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                                Nodes.Add(new RoleNode(role));
                            });
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
                        });
                    } catch (Exception ex) {
                        // After an exception the final EnableTree is skipped, so the tree is
                        // enabled again here.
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
