/*
 * Lists a database's application roles as RoleNode children of the Application Roles folder. A
 * worker thread holding ExtendedProperties.Sync clears the folder and adds one node per role
 * through mainForm.Invoke. This folder does not disable or enable the tree, and errors are only
 * logged.
 */
using System;
using Microsoft.SqlServer.Management.Smo;
using System.Windows.Forms;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Security {
	public class ApplicationRolesNode: SmoTreeNode, IExpandable {
		private readonly Database database;
		
		public ApplicationRolesNode(Database database)
			: base(true, false, null, "Application Roles") {
			this.database = database;
		}
		
		public void DynamicExpand() {
			new System.Threading.Thread(UpDateChildNodes).Start();
		}
		
		private void UpDateChildNodes() {
			lock(ExtendedProperties.Sync) {
			try {
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate { Nodes.Clear(); });
			if(database == null) return; 
			foreach (ApplicationRole a in database.ApplicationRoles)
				ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
				                                   	Nodes.Add(new RoleNode(a));
				                                   }); 
		} catch (Exception e) { ErrorLib.LogError(e); }
    }
		}
	}
}
