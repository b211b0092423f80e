using System.Linq;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability {
	/// <summary>
	/// Branch listing the database's non-system table-valued functions; children are built only
	/// when DynamicExpand runs.
	/// </summary>
	public class TableValuedFunctionsNode: SmoTreeNode, IExpandable {
		private readonly Database database;
		
		public TableValuedFunctionsNode(Database database)
			: base(true, false, null, "Table-valued Functions") {
			this.database = database;
		}
		
		public void DynamicExpand() {
			new System.Threading.Thread(UpDateChildNodes).Start();
		}
		
		/// <summary>
		/// Runs on a worker thread, so every change to Nodes or the tree goes through
		/// mainForm.Invoke and so runs on the UI thread.
		/// </summary>
		private void UpDateChildNodes() {
			// Holding ExtendedProperties.Sync keeps two expansions from clearing and filling
			// branches at the same time. An exception while listing the functions is caught so
			// the tree is enabled again.
			lock(ExtendedProperties.Sync) {
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
			                                   	((EditorForm)ExtendedProperties.mainForm).DisableTree();
			                                   }); 
			// Clearing first means a repeated expand rebuilds the list instead of adding
			// duplicates.
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
			                                   	Nodes.Clear();
			                                   }); 
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
			                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
			                                   }); 
			// With no database the branch stays empty and the tree stays enabled, because
			// EnableTree already ran above.
			if(database == null) return; 
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
			                                   	((EditorForm)ExtendedProperties.mainForm).DisableTree();
			                                   }); 
			// Enumerating the SMO collection may query the server, which is why this runs off the
			// UI thread. The function types Table and Inline are kept here.
			try {
			foreach (var a in database.UserDefinedFunctions.Cast<UserDefinedFunction>().Where(a => !a.IsSystemObject &&
			                                                                                 (a.FunctionType == UserDefinedFunctionType.Table || a.FunctionType == UserDefinedFunctionType.Inline))) {
				// One Invoke per item, so the tree fills in as items are enumerated.
				ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
				                                   	Nodes.Add(new FunctionNode(a));
				                                   }); 
			}
			} catch (System.Exception e) {
				// A failed listing leaves the branch with the items read so far.
				ErrorLib.LogError(e);
			}
			
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
			                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
			                                   }); 
		}
	}
	}
}
