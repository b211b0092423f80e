/*
 * Lists the database's user-defined types as TypeNode children of the User-Defined Types folder.
 * DynamicExpand only starts a thread. UpDateChildNodes then disables the tree, clears the old
 * children and enables it again. When a database is set, it disables the tree once more while it
 * adds one node per type through the main form's Invoke. An exception at any step is logged, and
 * the tree is enabled again.
 */
using System;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability {
	public class UserDefinedTypesNode: SmoTreeNode, IExpandable {
		private readonly Database database;
		
		public UserDefinedTypesNode(Database database)
			: base(true, false, null, "User-Defined Types") {
			this.database = database;
		}
		
		public void DynamicExpand() {
			new System.Threading.Thread(UpDateChildNodes).Start();
		}
		
		/// <summary>
		/// Runs on a worker thread under ExtendedProperties.Sync, so only one expansion edits the
		/// tree at a time.
		/// </summary>
		private void UpDateChildNodes() {
			lock(ExtendedProperties.Sync) {
			try {
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
			                                   {
			                                   	((EditorForm)ExtendedProperties.mainForm).DisableTree();
			                                   }); 
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate { Nodes.Clear(); });
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
			                                   {
			                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
			                                   }); 
			// A return inside the lock statement still releases ExtendedProperties.Sync, leaving
			// an empty folder and an enabled tree.
			if(database == null) return; 
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
			                                   	((EditorForm)ExtendedProperties.mainForm).DisableTree();
			                                   }); 
			// The foreach variable is fresh on each pass and Invoke waits for its delegate to
			// finish, so each node gets the type read in that pass.
			foreach (UserDefinedType a in database.UserDefinedTypes)
				ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
				                                   {
				                                   	Nodes.Add(new TypeNode(a));
				                                   }); 
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
			                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
			                                   }); 
		} catch (Exception e) {
			// Enabling here covers a failure anywhere after DisableTree, so the tree is not left
			// disabled.
			ErrorLib.LogError(e);
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
			                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
			                                   });
		}
    }
		}
	}
}
