/*
 * Top of a database's security subtree. Expanding it starts a background thread that takes the
 * shared lock and clears the children. When a database is set, the thread adds a UsersNode, a
 * RolesNode and a SchemasNode in that order, each given the same Database. Those children fill
 * themselves in only when they are expanded in turn, so this expansion reads no server data
 * itself. Tree changes go through the main form's Invoke, with the tree disabled while they are
 * made.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Security
{
    public class SecurityNode : SmoTreeNode, IExpandable {
        /// <summary>
        /// Holds the database only to hand it on to the children created on expansion.
        /// </summary>
        public SecurityNode(Database database) : base(true, false, null, "Security") {
            Database = database;
        }
        public void DynamicExpand() {
            new Thread(() => {
                lock (ExtendedProperties.globalObject) {
                    try {
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).DisableTree();
                        });
                        // Clearing first means every expansion rebuilds the three children from
                        // scratch and drops whatever they had loaded before.
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            Nodes.Clear();
                        });
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
                        });

                        // A null database leaves the node empty; the tree was re-enabled just
                        // before this return.
                        if (Database == null) {
                            return;
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).DisableTree();
                        });
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            Nodes.Add(new UsersNode(Database));
                        });
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            Nodes.Add(new RolesNode(Database));
                        });
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            Nodes.Add(new SchemasNode(Database));
                        });
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
                        });
                    } catch (Exception ex) {
                        // An exception skips the final EnableTree, so the tree is enabled here.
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
