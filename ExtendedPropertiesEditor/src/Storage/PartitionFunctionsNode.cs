/*
 * Lists a database's partition functions under a container node, loading them on a new thread each
 * time DynamicExpand is called. The worker holds ExtendedProperties.threadLock for the whole load,
 * so two expansions guarded by that lock cannot interleave their clears and adds. Each step that
 * touches the tree is marshalled to the main form with Invoke. Invoke blocks until the UI thread
 * has run the step, so the steps keep their order.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Storage
{
	public class PartitionFunctionsNode : SmoTreeNode, IExpandable
	{
		/// <summary>
		/// May be null; expansion then only clears the children.
		/// </summary>
		private readonly Database _database;

		public PartitionFunctionsNode(Database database)
			: base(true, false, null, "Funciones de partición")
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

			                        				// Without this clear a second expansion would add
			                        				// every function again.
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Clear()));

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));

			                        				if (_database == null) return;

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				// _database.PartitionFunctions is enumerated off the
			                        				// UI thread. One PartitionFunctionNode is added per
			                        				// function, so a database with three functions gets
			                        				// three children.
			                        				foreach (PartitionFunction partitionFunction in _database.PartitionFunctions)
			                        				{
			                        					ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
			                        					                                                    {
			                        					                                                    	Nodes.Add(new PartitionFunctionNode(partitionFunction));
			                        					                                                    }));
			                        				}

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        			catch (Exception e)
			                        			{
			                        				// A failure mid-load leaves the list partial; the
			                        				// tree is enabled again.
			                        				ErrorLibrary.ExceptionHandling.HandleException(e);
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        		}
			                        	});
			thread.Start();
		}
	}
}
