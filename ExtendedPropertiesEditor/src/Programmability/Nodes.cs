/*
 * Builds the Programmability branch of the server tree on demand. Each expandable node's
 * DynamicExpand starts a new thread, takes the shared ExtendedProperties.Sync lock, and sends
 * every tree change to the main form's UI thread through Invoke. It first clears the node's
 * children and then re-creates them from the SMO Database or StoredProcedure the node holds, so
 * expanding again rebuilds the list rather than appending to it. Grouping nodes pass a null Urn
 * and are not extended-property hosts, while object nodes pass the SMO object's Urn and are. The
 * tree is disabled while nodes change and enabled again at the end, or after an error has been
 * logged.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ErrorLibrary;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;
using Error = ErrorLibrary.Error;
using RuleCollection = Microsoft.SqlServer.Management.Smo.RuleCollection;
using Schema = Microsoft.SqlServer.Management.Smo.Schema;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
	//
	// Summary:
	//     Represents the top-level node of the server navigation tree which represents
	//     the hierarchy of the target server's database programmability features.
	public class ProgrammabilityNode : SmoTreeNode, IExpandable
	{
		//
		// Summary:
		//     The SMO database to which this node belongs.
		private readonly Database database;

		/// <summary>
		/// Keeps the database for later expansion; a null database makes expansion leave this node
		/// with no children.
		/// </summary>
		public ProgrammabilityNode(Database database)
			: base(isParent: true, isExtendedPropertiesHost: false, null, "Programmability")
		{
			this.database = database;
		}

		//
		// Summary:
		//     Populate all child nodes, ie dynamically "expand" the node.
		public void DynamicExpand()
		{
			// SMO enumeration runs off the UI thread, while Invoke blocks this worker until the UI
			// thread has run each delegate, so the tree changes happen in the order written.
			new Thread(delegate ()
			{
				// lockTaken becomes true only if Monitor.Enter actually acquires the lock, so the
				// finally block releases only a lock this thread holds.
				bool lockTaken = false;
				object syncRoot = null;
				try
				{
					syncRoot = ExtendedProperties.Sync;
					// Every DynamicExpand in this file locks the same Sync object, so two
					// expansions cannot interleave their clears and adds.
					Monitor.Enter(syncRoot, ref lockTaken);
					try
					{
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).DisableTree();
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Clear();
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
						// The tree is re-enabled before this check, so a null database leaves an
						// empty, usable node; the return still passes through the finally block
						// and releases the lock.
						if (database == null)
						{
							return;
						}
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).DisableTree();
						});
						// Children are added in this fixed order, each built with the same
						// database: Stored Procedures, Functions, Database Triggers, Assemblies,
						// Types, Rules, Defaults, Plan Guides.
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Add(new StoredProceduresNode(database));
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Add(new FunctionsNode(database));
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Add(new DatabaseTriggersNode(database));
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Add(new AssembliesNode(database));
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Add(new TypesNode(database));
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Add(new RulesNode(database));
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Add(new DefaultsNode(database));
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Add(new PlanGuidesNode(database));
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
					}
					catch (Exception exception)
					{
						// Any failure, including SMO errors raised while enumerating a collection,
						// is passed here instead of ending the background thread, and the tree is
						// enabled again.
						global::ErrorLibrary.Error.Log(exception);
						// Nodes added before the failure stay in the tree, so after an error the
						// node can show a partial child list.
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
					}
				}
				finally
				{
					if (lockTaken)
					{
						Monitor.Exit(syncRoot);
					}
				}
			}).Start();
		}
	}

	//
	// Summary:
	//     Represents a single rule node in the server tree.
	public class RuleNode : SmoTreeNode
	{
		/// <summary>
		/// The Urn identifies the rule whose extended properties are edited; all three image keys
		/// are the same so the icon does not change when the node is selected.
		/// </summary>
		public RuleNode(NamedSmoObject rule)
			: base(isParent: false, isExtendedPropertiesHost: true, rule.Urn, rule.Name)
		{
			base.ImageKey = "rule";
			base.SelectedImageKey = "rule";
			base.StateImageKey = "rule";
		}
	}

	//
	// Summary:
	//     Represents the top-level "Rules" node in the server tree.
	public class RulesNode : SmoTreeNode, IExpandable
	{
		//
		// Summary:
		//     The SMO database to which this node belongs.
		private readonly Database database;

		/// <summary>
		/// A null database leaves this node empty when it is expanded.
		/// </summary>
		public RulesNode(Database database)
			: base(isParent: true, isExtendedPropertiesHost: false, null, "Rules")
		{
			this.database = database;
		}

		//
		// Summary:
		//     Populate all child nodes, ie dynamically "expand" the node.
		public void DynamicExpand()
		{
			new Thread(delegate ()
			{
				bool lockTaken = false;
				object syncRoot = null;
				try
				{
					syncRoot = ExtendedProperties.Sync;
					Monitor.Enter(syncRoot, ref lockTaken);
					try
					{
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).DisableTree();
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Clear();
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
						if (database == null)
						{
							return;
						}
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).DisableTree();
						});
						// Each rule gets its own Invoke, and because Invoke waits, the node for
						// one rule is added before the enumeration moves to the next.
						foreach (Rule rule in database.Rules)
						{
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
							{
								Nodes.Add(new RuleNode(rule));
							});
						}
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
					}
					catch (Exception exception)
					{
						global::ErrorLibrary.Error.Log(exception);
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
					}
				}
				finally
				{
					if (lockTaken)
					{
						Monitor.Exit(syncRoot);
					}
				}
			}).Start();
		}
	}

	//
	// Summary:
	//     Represents the top-level "Scalar-Valued Functions" node in the server tree.
	public class ScalarValuedFunctionsNode : SmoTreeNode, IExpandable
	{
		//
		// Summary:
		//     The SMO database to which this node belongs.
		private readonly Database database;

		/// <summary>
		/// Grouping node for scalar functions only; a null database leaves it empty on expansion.
		/// </summary>
		public ScalarValuedFunctionsNode(Database database)
			: base(isParent: true, isExtendedPropertiesHost: false, null, "Scalar-valued Functions")
		{
			this.database = database;
		}

		//
		// Summary:
		//     Populate all child nodes, ie dynamically "expand" the node.
		public void DynamicExpand()
		{
			new Thread(delegate ()
			{
				bool lockTaken = false;
				object syncRoot = null;
				try
				{
					syncRoot = ExtendedProperties.Sync;
					Monitor.Enter(syncRoot, ref lockTaken);
					// If a step fails, the catch below reports it and the finally block below runs.
					// The lock is still released in that case.
					ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
					{
						((EditorForm)ExtendedProperties.mainForm).DisableTree();
					});
					ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
					{
						Nodes.Clear();
					});
					ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
					{
						((EditorForm)ExtendedProperties.mainForm).EnableTree();
					});
					// Here the null case skips the add phase instead of returning; either way,
					// control reaches the finally block.
					if (database != null)
					{
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).DisableTree();
						});
						// Skips system functions and keeps only Scalar ones, so a user-defined
						// table-valued function in the same database gets no node here.
						foreach (UserDefinedFunction item in from UserDefinedFunction udf in database.UserDefinedFunctions
							where !udf.IsSystemObject && udf.FunctionType == UserDefinedFunctionType.Scalar
							select udf)
						{
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
							{
								Nodes.Add(new FunctionNode(item));
							});
						}
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
					}
				}
				catch (Exception exception)
				{
					global::ErrorLibrary.Error.Log(exception);
					ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
					{
						((EditorForm)ExtendedProperties.mainForm).EnableTree();
					});
				}
				finally
				{
					if (lockTaken)
					{
						Monitor.Exit(syncRoot);
					}
				}
			}).Start();
		}
	}

	//
	// Summary:
	//     Represents a single stored procedure node in the server tree.
	public class StoredProcedureNode : SmoTreeNode, IExpandable
	{
		private readonly StoredProcedure storedProcedure;

		/// <summary>
		/// The label joins schema and name, so a procedure named Load in schema dbo shows as
		/// "dbo.Load"; the node is both a parent and an extended-property host.
		/// </summary>
		public StoredProcedureNode(StoredProcedure storedProcedure)
			: base(isParent: true, isExtendedPropertiesHost: true, storedProcedure.Urn, storedProcedure.Schema + "." + storedProcedure.Name)
		{
			this.storedProcedure = storedProcedure;
			base.ImageKey = "storedProcedure";
			base.SelectedImageKey = "storedProcedure";
			base.StateImageKey = "storedProcedure";
		}

		//
		// Summary:
		//     Populate all child nodes, ie dynamically "expand" the node.
		public void DynamicExpand()
		{
			// Same lock-and-Invoke pattern as the grouping nodes, with the stored procedure
			// instead of a database as the source.
			new Thread(delegate ()
			{
				bool lockTaken = false;
				object syncRoot = null;
				try
				{
					syncRoot = ExtendedProperties.Sync;
					Monitor.Enter(syncRoot, ref lockTaken);
					try
					{
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).DisableTree();
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Clear();
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
						// A null procedure leaves the node with no children and the tree enabled.
						if (storedProcedure == null)
						{
							return;
						}
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).DisableTree();
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							// The only child is a single Parameters grouping node, which loads the
							// parameters when it is expanded.
							Nodes.Add(new StoredProcedureParametersNode(storedProcedure));
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
					}
					catch (Exception exception)
					{
						global::ErrorLibrary.Error.Log(exception);
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
					}
				}
				finally
				{
					if (lockTaken)
					{
						Monitor.Exit(syncRoot);
					}
				}
			}).Start();
		}
	}

	//
	// Summary:
	//     Represents a single stored procedure parameter node in the server tree.
	public class StoredProcedureParameterNode : SmoTreeNode
	{
		/// <summary>
		/// The label's suffix comes from IsOutputParameter, so an output parameter named x shows as
		/// "x (output)" and any other parameter as "x (input)".
		/// </summary>
		public StoredProcedureParameterNode(StoredProcedureParameter parameter)
			: base(isParent: false, isExtendedPropertiesHost: true, parameter.Urn, (parameter.IsOutputParameter ? (parameter.Name + " (output)") : (parameter.Name + " (input)")))
		{
		}
	}

	//
	// Summary:
	//     Represents an individual stored procedure "Parameters" node.
	public class StoredProcedureParametersNode : SmoTreeNode, IExpandable
	{
		//
		// Summary:
		//     The SMO stored procedure to which this node belongs.
		private readonly StoredProcedure storedProcedure;

		/// <summary>
		/// Keeps the procedure whose Parameters collection is read on expansion.
		/// </summary>
		public StoredProcedureParametersNode(StoredProcedure storedProcedure)
			: base(isParent: true, isExtendedPropertiesHost: false, null, "Parameters")
		{
			this.storedProcedure = storedProcedure;
		}

		//
		// Summary:
		//     Populate all child nodes, ie dynamically "expand" the node.
		public void DynamicExpand()
		{
			new Thread(delegate ()
			{
				bool lockTaken = false;
				object syncRoot = null;
				try
				{
					syncRoot = ExtendedProperties.Sync;
					Monitor.Enter(syncRoot, ref lockTaken);
					try
					{
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).DisableTree();
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Clear();
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
						if (storedProcedure == null)
						{
							return;
						}
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).DisableTree();
						});
						// Parameter nodes are added in the order the SMO collection enumerates
						// them.
						foreach (StoredProcedureParameter parameter in storedProcedure.Parameters)
						{
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
							{
								Nodes.Add(new StoredProcedureParameterNode(parameter));
							});
						}
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							// Nodes.Add with a string adds a plain TreeNode rather than an
							// SmoTreeNode, so this entry has no Urn; it is added after the
							// parameters, even when the procedure has none.
							Nodes.Add("Not available in SMO yet...");
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
					}
					catch (Exception exception)
					{
						// Any exception from reading the parameters lands here; the node keeps
						// whatever children were added before it.
						global::ErrorLibrary.Error.Log(exception);
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
					}
				}
				finally
				{
					if (lockTaken)
					{
						Monitor.Exit(syncRoot);
					}
				}
			}).Start();
		}
	}

	//
	// Summary:
	//     Represents the top-level "Stored Procedures" node in the server tree.
	public class StoredProceduresNode : SmoTreeNode, IExpandable
	{
		//
		// Summary:
		//     The SMO database to which this node belongs.
		private readonly Database database;

		/// <summary>
		/// A null database leaves this node empty when it is expanded.
		/// </summary>
		public StoredProceduresNode(Database database)
			: base(isParent: true, isExtendedPropertiesHost: false, null, "Stored Procedures")
		{
			this.database = database;
		}

		//
		// Summary:
		//     Populate all child nodes, ie dynamically "expand" the node.
		public void DynamicExpand()
		{
			new Thread(delegate ()
			{
				bool lockTaken = false;
				object syncRoot = null;
				try
				{
					syncRoot = ExtendedProperties.Sync;
					Monitor.Enter(syncRoot, ref lockTaken);
					try
					{
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).DisableTree();
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							Nodes.Clear();
						});
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
						// The add phase runs only for a non-null database; otherwise the node
						// stays cleared and the tree stays enabled.
						if (database != null)
						{
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
							{
								((EditorForm)ExtendedProperties.mainForm).DisableTree();
							});
							// System procedures are filtered out, so only user procedures get
							// nodes, each of which can later be expanded to its parameters.
							foreach (StoredProcedure item in from StoredProcedure procedure in database.StoredProcedures
								where !procedure.IsSystemObject
								select procedure)
							{
								ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
								{
									Nodes.Add(new StoredProcedureNode(item));
								});
							}
							ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
							{
								((EditorForm)ExtendedProperties.mainForm).EnableTree();
							});
						}
					}
					catch (Exception exception)
					{
						global::ErrorLibrary.Error.Log(exception);
						ExtendedProperties.mainForm.Invoke((MethodInvoker)delegate
						{
							((EditorForm)ExtendedProperties.mainForm).EnableTree();
						});
					}
				}
				finally
				{
					// Releases Sync on every exit path, whether the add phase succeeds, returns
					// early or throws, so later expansions are not blocked.
					if (lockTaken)
					{
						Monitor.Exit(syncRoot);
					}
				}
			}).Start();
		}
	}
}
