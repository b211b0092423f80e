/*
 * Lists the columns of a table or view as children loaded on a worker thread; TableViewBase is the
 * SMO base of both. Unlike the database containers, DynamicExpand clears the children first and
 * only then disables the tree. It has no null check, so a null _tableview throws inside the try
 * and goes to the catch.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
	public class ColumnsNode : SmoTreeNode, IExpandable
	{
		private readonly TableViewBase _tableview;

		public ColumnsNode(TableViewBase tableview)
			: base(true, false, null, "Columnas")
		{
			_tableview = tableview;
		}

		public void DynamicExpand()
		{
			var thread = new Thread(delegate()
			                        	{
			                        		lock (ExtendedProperties.threadLock)
			                        		{
			                        			try
			                        			{
			                        				// Clearing before the load keeps a re-expansion from
			                        				// listing each column twice.
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Clear()));

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

			                        				// Columns are enumerated off the UI thread and added
			                        				// one at a time in collection order.
			                        				foreach (Column column in _tableview.Columns)
			                        				{
			                        					ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new ColumnNode(column))));
			                        				}

			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        			}
			                        			catch (Exception e)
			                        			{
			                        				// Errors after DisableTree re-enable the tree before being handled.
			                        				ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
			                        				ErrorLibrary.ExceptionHandling.HandleException(e);
			                        			}
			                        		}
			                        	});
			thread.Start();
		}
	}
}
