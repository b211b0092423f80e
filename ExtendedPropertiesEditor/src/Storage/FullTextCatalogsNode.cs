/*
 * Builds the tree node that lists a database's full-text catalogs and fills its children on demand
 * from a worker thread. DynamicExpand clears the node and, if a Database was given, adds one
 * FullTextCatalogNode per catalog. Every change to the tree is sent to the main form's thread
 * through Invoke. The tree is disabled while children are added and enabled again at the end.
 * ExtendedProperties.threadLock serializes this load with other code that locks the same object.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Storage
{
	public class FullTextCatalogsNode : SmoTreeNode, IExpandable
	{
		/// <summary>
		/// Source of the catalogs; null is accepted and leaves the node empty after expansion.
		/// </summary>
		private readonly Database _database;

		public FullTextCatalogsNode(Database database)
			: base(true, false, null, "Catalogos de texto completo")
		{
			_database = database;
		}

		/// <summary>
		/// Returns as soon as the worker starts, so the children are not yet present when the
		/// caller resumes.
		/// </summary>
		public void DynamicExpand()
		{
			var thread = new Thread(delegate()
			                        	{
			                        		lock (ExtendedProperties.threadLock)
			                        		{
			                        			try
			                        			{
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				// Clearing first means a second expansion rebuilds
			                        				// the list instead of appending duplicates.
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Clear()));

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));

			                        				if (_database == null) return;

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				// The SMO collection is enumerated on this worker
			                        				// thread, so any round trip to the server does not
			                        				// block the form. Invoke waits for each delegate, so
			                        				// the captured fullTextCatalog is still the current
			                        				// item when its node is built.
			                        				foreach (FullTextCatalog fullTextCatalog in _database.FullTextCatalogs)
			                        				{
			                        					ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
			                        					                                                    {
			                        					                                                    	Nodes.Add(new FullTextCatalogNode(fullTextCatalog));
			                        					                                                    }));
			                        				}

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        			catch (Exception e)
			                        			{
			                        				// An exception before the final EnableTree is passed
			                        				// to the shared handler and the tree is enabled
			                        				// again here.
			                        				ErrorLibrary.ExceptionHandling.HandleException(e);
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        		}
			                        	});
			thread.Start();
		}
	}
}
