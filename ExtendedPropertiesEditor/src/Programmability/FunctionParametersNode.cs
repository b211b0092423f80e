/*
 * Lists a user-defined function's parameters beneath a node labelled Parameters, loading them when
 * the node is expanded. DynamicExpand spawns a thread that takes ExtendedProperties.DbLock and
 * reads _userDefinedFunction.Parameters off the UI thread. It adds one FunctionParameterNode per
 * parameter through synchronous mainForm.Invoke calls. The existing children are cleared first,
 * and the tree is disabled while clearing and while filling.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class FunctionParametersNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// Function whose Parameters collection is enumerated; FunctionNode supplies it when that
        /// node is expanded.
        /// </summary>
        private readonly UserDefinedFunction _userDefinedFunction;

        public FunctionParametersNode(UserDefinedFunction userDefinedFunction) : base(true, false, null, "Parameters")
        {
            _userDefinedFunction = userDefinedFunction;
        }

        public void DynamicExpand()
        {
            new Thread(delegate()
            {
                // The lock is held until the thread finishes, including the waits on each Invoke.
                lock (ExtendedProperties.DbLock)
                {
                    try
                    {
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    DisableTree()));
                        // Cleared before the null check so that a rebuilt list never mixes old and
                        // new parameter nodes.
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Clear()));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    EnableTree()));
                        // The tree is already enabled again here, so this early return leaves it
                        // usable with no children.
                        if (_userDefinedFunction == null)
                            return;

                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    DisableTree()));
                        // Parameters are added in collection order; a function with two parameters
                        // gets two children, and one with none gets an empty Parameters node.
                        foreach (UserDefinedFunctionParameter parameter in _userDefinedFunction.Parameters)
                        {
                            // The local copy gives each queued lambda its own parameter.
                            var parameter1 = parameter;
                            ExtendedProperties.mainForm.Invoke(
                                (MethodInvoker) (() => Nodes.Add(new FunctionParameterNode(parameter1))));
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    EnableTree()));
                    }
                    catch (Exception exception)
                    {
                        // Logged; a failure partway leaves a partial list, and the tree is
                        // enabled again.
                        exception.LogException();
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                    }
                }
            }).Start();
        }
    }
}
