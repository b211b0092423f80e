/*
 * Fills the XML Schema Collections folder with one XmlSchemaCollectionNode for each collection in
 * the database. DynamicExpand returns at once. The new thread waits on ExtendedProperties.Sync,
 * clears the folder, and refills it while the tree is disabled, sending each change to the UI
 * thread through mainForm.Invoke. Failures are logged and end with the tree enabled.
 */
using System;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability {
	public class XmlSchemaCollectionsNode: SmoTreeNode, IExpandable {
		private readonly Database database;
		
		public XmlSchemaCollectionsNode(Database database)
			: base(true, false, null, "XML Schema Collections") {
			this.database = database;
		}
		
		public void DynamicExpand() {
			new System.Threading.Thread(UpDateChildNodes).Start();
		}
		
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
			// With a null database the folder stays empty, and the lock is released as the lock
			// block is left.
			if(database == null) return; 
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
			                                   {
			                                   	((EditorForm)ExtendedProperties.mainForm).DisableTree();
			                                   }); 
			// Enumerating database.XmlSchemaCollections happens on the worker thread. Only
			// creating each node and adding it run on the UI thread.
			foreach (XmlSchemaCollection a in database.XmlSchemaCollections)
				ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
				                                   {
				                                   	Nodes.Add(new XmlSchemaCollectionNode(a));
				                                   }); 
			ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
			                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
			                                   }); 
		} catch (Exception e) {
			ErrorLib.LogError(e);
			// A second try makes sure an error from this Invoke is logged instead of being left
			// unhandled on the worker thread.
			try {
				ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate {
				                                   	((EditorForm)ExtendedProperties.mainForm).EnableTree();
				                                   });
			} catch (Exception ex) { ErrorLib.LogError(ex); }
		}
    }
		}
	}
}
