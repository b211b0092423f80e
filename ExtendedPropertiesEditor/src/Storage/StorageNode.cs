/*
 * Provides a database's storage node, whose expansion adds two fixed children instead of querying
 * a collection. DynamicExpand clears the node on the main form's thread. If a Database was given,
 * it then adds a PartitionSchemesNode followed by a PartitionFunctionsNode, both holding the same
 * Database. Those children load their own items only when they are expanded, so expanding this
 * node enumerates no objects. The work runs on a new thread under ExtendedProperties.threadLock,
 * with the tree disabled while the children are added.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Sdk.Sfc;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Storage
{
	public class StorageNode : SmoTreeNode, IExpandable
	{
		/// <summary>
		/// Passed unchanged to both child nodes; null makes expansion stop after the clear.
		/// </summary>
		private readonly Database _database;

		public StorageNode(Database database)
			: base(true, false, null, "Almacenamiento")
		{
			_database = database;
		}

		public void DynamicExpand()
		{
			var thread = new Thread(delegate()
			                        	{
			                        		lock (ExtendedProperties.threadLock)
			                        		{
			                        			try
			                        			{
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				// Clearing keeps a repeated expansion from producing
			                        				// two copies of each child.
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Clear()));

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));

			                        				if (_database == null) return;

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				// Schemes are added before functions, so they sit in
			                        				// that order in Nodes.
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
			                        				                                                    {
			                        				                                                    	Nodes.Add(new PartitionSchemesNode(_database));
			                        				                                                    }));

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
			                        				                                                    {
			                        				                                                    	Nodes.Add(new PartitionFunctionsNode(_database));
			                        				                                                    }));

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        			catch (Exception e)
			                        			{
			                        				// Errors go to the shared handler; the tree is
			                        				// enabled again if a later step failed.
			                        				ErrorLibrary.ExceptionHandling.HandleException(e);
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        		}
			                        	});
			thread.Start();
		}
	}
}
