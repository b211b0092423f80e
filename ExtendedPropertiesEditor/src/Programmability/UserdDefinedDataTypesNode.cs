/*
 * Loads the database's user-defined data types into the User-Defined Data Types folder as TypeNode
 * children. Expansion hands the work to a new thread, so SMO reads the collection off the UI
 * thread. That thread queues behind other expansions on ExtendedProperties.Sync. Old children are
 * cleared before the reload, so expanding this folder again does not duplicate its nodes.
 */
using System;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability {
	public class UserdDefinedDataTypesNode: SmoTreeNode, IExpandable {
		private readonly Database database;
		
		public UserdDefinedDataTypesNode(Database database)
			: base(true, false, null, "User-Defined Data Types") {
			this.database = database;
		}
		
		public void DynamicExpand() {
			new System.Threading.Thread(UpDateChildNodes).Start();
		}
		
		/// <summary>
		/// Worker-thread body. The lock on ExtendedProperties.Sync serializes it with other
		/// expansions, and UI work goes through Invoke.
		/// </summary>
		private void UpDateChildNodes() {
			lock(ExtendedProperties.Sync) {
			// Any failure is logged, and the tree is enabled again afterwards.
			try {
			// Disable, clear and enable run as three separate synchronous Invokes, in that order,
			// before the database is checked.
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
			                                   {
			                                   	((EditorForm)ExtendedProperties.mainForm).DisableTree();
			                                   }); 
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
			                                   {
			                                   	Nodes.Clear();
			                                   }); 
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
			                                   {
			                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
			                                   }); 
			// With no database the method stops right after clearing, so the folder shows no
			// children.
			if(database == null) return; 
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
			                                   {
			                                   	((EditorForm)ExtendedProperties.mainForm).DisableTree();
			                                   }); 
			// If the collection throws part-way through, the nodes added so far stay, and control
			// goes to the catch below.
			foreach (UserDefinedDataType a in database.UserDefinedDataTypes)
				ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
				                                   	Nodes.Add(new TypeNode(a));
				                                   }); 
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
			                                   {
			                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
			                                   }); 
		} catch (Exception e) {
			ErrorLib.LogError(e);
			try {
				// This Invoke is guarded separately, so an error raised while enabling the tree is
				// logged rather than thrown out of the catch block.
				ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
				                                   {
				                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
				                                   });
			} catch (Exception ex) { ErrorLib.LogError(ex); }
		}
    }
		}
	}
}
