/*
 * Fills a database's synonyms node on demand. DynamicExpand starts a worker thread that holds
 * ExtendedProperties.threadLock and clears the existing children through the main form. When a
 * Database is present, it disables the tree, adds one SynonymNode per synonym and enables the tree
 * again. Exceptions from the SMO enumeration or from any Invoke call inside the try reach the
 * catch block.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Synonyms
{
	public class SynonymsNode : SmoTreeNode, IExpandable
	{
		/// <summary>
		/// Null is accepted; the node is then left without children.
		/// </summary>
		private readonly Database _database;

		public SynonymsNode(Database database)
			: base(true, false, null, "Sinónimos")
		{
			_database = database;
		}

		public void DynamicExpand()
		{
			// A new thread is made on each call; the lock inside, not the number of threads, keeps
			// loads from overlapping.
			var thread = new Thread(delegate()
			                        	{
			                        		lock (ExtendedProperties.threadLock)
			                        		{
			                        			try
			                        			{
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Clear()));

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));

			                        				if (_database == null) return;

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				// Each synonym is handed to the UI thread by a
			                        				// synchronous Invoke, so the captured loop variable
			                        				// still refers to this iteration's synonym when its
			                        				// SynonymNode is built.
			                        				foreach (Synonym synonym in _database.Synonyms)
			                        				{
			                        					ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
			                        					                                                    {
			                        					                                                    	Nodes.Add(new SynonymNode(synonym));
			                        					                                                    }));
			                        				}

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        			catch (Exception e)
			                        			{
			                        				// A failure leaves the list partial; the tree is
			                        				// enabled again.
			                        				ErrorLibrary.ExceptionHandling.HandleException(e);
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        		}
			                        	});
			thread.Start();
		}
	}
}
