/*
 * Builds the Types folder of a database, which holds four expandable child folders: user-defined
 * data types, user-defined table types, user-defined types and XML schema collections. Expanding
 * it starts a worker thread that takes the shared ExtendedProperties.Sync lock, clears the branch,
 * and sends every tree change to the main form through Invoke, with the tree disabled while the
 * children are added. Only the four folder nodes are created here, and no objects inside them are
 * read. Errors are logged, and the tree is enabled again.
 */
using System;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability {
	public class TypesNode: SmoTreeNode, IExpandable {
		private readonly Database database;
		
		public TypesNode(Database database)
			: base(true, false, null, "Types") {
			this.database = database;
		}
		
		public void DynamicExpand() {
			new System.Threading.Thread(
				delegate() {
					bool lockTaken = false;
					try {
						// Monitor.Enter with ref lockTaken sets the flag only once the lock is
						// actually held, so the finally block below exits the monitor only when it
						// was entered.
						System.Threading.Monitor.Enter(ExtendedProperties.Sync, ref lockTaken);
						try {
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
							                                   	((EditorForm)ExtendedProperties.mainForm).DisableTree();
							                                   }); 
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate() { Nodes.Clear(); });
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
							                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
							                                   }); 
							// Returning here still runs the finally block, so the lock is
							// released, and the branch is left empty with the tree enabled.
							if(database == null) return; 
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
							                                   	((EditorForm)ExtendedProperties.mainForm).DisableTree();
							                                   }); 
							// Each Invoke blocks until the UI thread has run its delegate, so the
							// four folders are added in exactly this order.
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
							                                   {
							                                   	Nodes.Add(new UserdDefinedDataTypesNode(database));
							                                   }); 
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
							                                   	Nodes.Add(new UserDefinedTableTypesNode(database));
							                                   });
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
							                                   	Nodes.Add(new UserDefinedTypesNode(database));
							                                   });
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
							                                   {
							                                   	Nodes.Add(new XmlSchemaCollectionsNode(database));
							                                   }); 
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
							                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
							                                   }); 
						} catch (Exception e) {
							// The tree may have been disabled before the failure, so the catch
							// enables it again after logging.
							ErrorLib.LogError(e);
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
							                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
							                                   });
						}
					} finally {
						if(lockTaken) System.Threading.Monitor.Exit(ExtendedProperties.Sync);
					}
				}).Start();
		}
	}
}
