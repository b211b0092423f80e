/*
 * Fills the User-Defined Table Types folder with one TypeNode for each table type in the database.
 * Expansion runs on a new thread that holds ExtendedProperties.Sync, so it waits for any other
 * expansion that uses that lock. The branch is cleared first and then refilled, with the tree
 * disabled during the fill. Every change to Nodes goes through mainForm.Invoke because the tree
 * belongs to the UI thread.
 */
using System;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability {
	public class UserDefinedTableTypesNode: SmoTreeNode, IExpandable {
		private readonly Database database;
		
		public UserDefinedTableTypesNode(Database database)
			: base(true, false, null, "User-Defined Table Types") {
			this.database = database;
		}
		
		public void DynamicExpand() {
			new System.Threading.Thread(
				delegate() {
					bool lockTaken = false;
					try {
						System.Threading.Monitor.Enter(ExtendedProperties.Sync, ref lockTaken);
						try {
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
							                                   	((EditorForm)ExtendedProperties.mainForm).DisableTree();
							                                   }); 
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate() { Nodes.Clear(); });
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
							                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
							                                   }); 
							// A null database leaves the folder empty and the tree enabled, and
							// the finally still releases the lock.
							if(database == null) return; 
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
							                                   	((EditorForm)ExtendedProperties.mainForm).DisableTree();
							                                   }); 
							// Reading the SMO collection can query the server, which is why this
							// loop runs off the UI thread. Each type is added by its own
							// synchronous Invoke, so the nodes appear in collection order.
							foreach (UserDefinedTableType a in database.UserDefinedTableTypes)
								ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
								                                   	Nodes.Add(new TypeNode(a));
								                                   }); 
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
							                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
							                                   }); 
						} catch (Exception e) {
							ErrorLib.LogError(e);
							// The re-enable is wrapped in its own try, so a failure of Invoke here
							// is logged rather than left unhandled on the worker thread.
							try {
								ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
								                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
								                                   });
							} catch (Exception e2) { ErrorLib.LogError(e2); }
						}
					} finally {
						if(lockTaken) System.Threading.Monitor.Exit(ExtendedProperties.Sync);
					}
				}).Start();
		}
	}
}
