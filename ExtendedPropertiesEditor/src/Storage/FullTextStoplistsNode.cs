/*
 * Builds the container node that lists a database's full-text stoplists when it is expanded.
 * DynamicExpand takes ExtendedProperties.threadLock and clears the children through the main form.
 * It stops there when no Database was given. Otherwise it disables the tree, adds one
 * FullTextStoplistNode per stoplist and enables the tree again.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Storage
{
	public class FullTextStoplistsNode : SmoTreeNode, IExpandable
	{
		private readonly Database _database;

		public FullTextStoplistsNode(Database database)
			: base(true, false, null, "Listas de parada de texto completo")
		{
			_database = database;
		}

		public void DynamicExpand()
		{
			// All node changes go through mainForm.Invoke because Windows Forms controls may only
			// be changed on the thread that created them.
			var thread = new Thread(delegate()
			                        	{
			                        		lock (ExtendedProperties.threadLock)
			                        		{
			                        			try
			                        			{
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Clear()));

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));

			                        				// With no database the node stays empty, and the
			                        				// tree stays usable because it was already
			                        				// re-enabled above.
			                        				if (_database == null) return;

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				foreach (FullTextStopList fullTextStopList in _database.FullTextStopLists)
			                        				{
			                        					ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new FullTextStoplistNode(fullTextStopList))));
			                        				}

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        			catch (Exception e)
			                        			{
			                        				// Errors go to the shared handler; the tree is
			                        				// re-enabled afterwards.
			                        				ErrorLibrary.ExceptionHandling.HandleException(e);
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        		}
			                        	});
			thread.Start();
		}
	}
}
