/*
 * Lists a database's users as child nodes, filled in on a background thread each time the node is
 * expanded. The thread holds the shared lock for the whole rebuild, clears the existing children,
 * and adds one UserNode for each entry in Database.Users, with no filtering. Every change to the
 * tree is made on the UI thread through the main form's Invoke, with the tree disabled around the
 * clear and around the adds.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Security {
	public class UsersNode : SmoTreeNode, IExpandable {
		public UsersNode(Database database) : base (true, false, null, "Users") {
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

                        // A null database is not treated as an error; the node is simply left
                        // without children.
                        if (Database == null) {
                            return;
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).DisableTree();
                        });
                        // Each iteration's Invoke waits for its Add to finish, so the delegate
                        // uses the captured user before the loop moves on. Ten users mean ten
                        // separate UI round-trips.
                        foreach (User user in Database.Users)
                        {
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                                Nodes.Add(new UserNode(user));
                            });
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
                            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
                        });
                    } catch (Exception ex) {
                        // After an exception the tree is enabled again.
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
