/*
 * Gives a database's partition schemes their own expandable node, which StorageNode creates with
 * the same Database. DynamicExpand runs on a fresh thread under ExtendedProperties.threadLock and
 * clears the children. It returns early when the database is null. Otherwise it adds one
 * PartitionSchemeNode per scheme while the tree is disabled.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Storage
{
	public class PartitionSchemesNode : SmoTreeNode, IExpandable
	{
		private readonly Database _database;

		public PartitionSchemesNode(Database database)
			: base(true, false, null, "Esquemas de partición")
		{
			_database = database;
		}

		public void DynamicExpand()
		{
			// The method returns once the thread starts; the children arrive later through the
			// Invoke calls.
			var thread = new Thread(delegate()
			                        	{
			                        		lock (ExtendedProperties.threadLock)
			                        		{
			                        			try
			                        			{
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Clear()));

			                        				// Re-enabling here means the early return below
			                        				// leaves the tree usable; the tree is disabled again
			                        				// before the load.
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));

			                        				if (_database == null) return;

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				foreach (PartitionScheme partitionScheme in _database.PartitionSchemes)
			                        				{
			                        					ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new PartitionSchemeNode(partitionScheme))));
			                        				}

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        			catch (Exception e)
			                        			{
			                        				// Exceptions reach the shared handler; the tree is
			                        				// enabled again afterwards.
			                        				ErrorLibrary.ExceptionHandling.HandleException(e);
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        		}
			                        	});
			thread.Start();
		}
	}
}
