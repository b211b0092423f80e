/*
 * Groups a database's role nodes under one expandable node. On expansion a background thread takes
 * the shared lock and clears the existing children. If a database is set, it then adds a
 * DatabaseRolesNode and an ApplicationRolesNode, which both receive the same Database and load
 * their own contents only when they are expanded. Every tree change runs on the UI thread through
 * the main form's Invoke, and the tree is disabled while children are being changed.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Security {
    public class RolesNode : SmoTreeNode, IExpandable {
        public RolesNode(Database database) : base(true, false, null, "Roles") {
            Database = database;
        }
        public void DynamicExpand() {
            new Thread(() => {
                // Every expandable node locks the same shared object, so two expansions cannot
                // rebuild the tree at the same time; a second one waits on its own thread.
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

                        // With no database the node stays empty, but the tree has already been
                        // enabled again.
                        if (Database == null) {
                            return;
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).DisableTree();
                        });
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            // Child order is fixed: database roles first, then application roles.
                            Nodes.Add(new DatabaseRolesNode(Database));
                        });
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            Nodes.Add(new ApplicationRolesNode(Database));
                        });
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
                        });
                    } catch (Exception ex) {
                        // An exception here skips the closing EnableTree call, so the tree is
                        // enabled here.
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
