/*
 * Represents one user-defined function as an expandable node labelled schema.name. Expanding it,
 * on a new thread under ExtendedProperties.DbLock, clears the children and adds a single
 * FunctionParametersNode for the same function. The parameters themselves are read only when that
 * child is expanded. All tree changes go through mainForm.Invoke, which runs them on the UI thread
 * and waits for them.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class FunctionNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// Kept so that expansion can hand the same SMO function to the parameters node.
        /// </summary>
        private readonly UserDefinedFunction _function;

        /// <summary>
        /// The label joins Schema and Name with a dot, so function GetTotal in schema dbo shows as
        /// dbo.GetTotal. Urn, Schema and Name are read before the base constructor runs, so a null
        /// argument throws here.
        /// </summary>
        public FunctionNode(UserDefinedFunction userDefinedFunction) : base(true, true, userDefinedFunction.Urn,
                                                                            userDefinedFunction.Schema + "." +
                                                                            userDefinedFunction.Name)
        {
            _function = userDefinedFunction;
            ImageKey = "S343545fgsgetceVM3dfgfdP4";
            SelectedImageKey = "S343545fgsgetceVM3dfgfdP4";
            StateImageKey = "S343545fgsgetceVM3dfgfdP4";
        }

        public void DynamicExpand()
        {
            new Thread(delegate()
                           {
                               lock (ExtendedProperties.DbLock)
                               {
                                   try
                                   {
                                       ExtendedProperties.mainForm.Invoke((MethodInvoker)(() =>
                                                                                          ((EditorForm)
                                                                                           ExtendedProperties.mainForm).
                                                                                              DisableTree()));
                                       // Clearing first means each expansion ends with one
                                       // parameters child rather than one more per expansion.
                                       ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Clear()));
                                       ExtendedProperties.mainForm.Invoke((MethodInvoker)(() =>
                                                                                          ((EditorForm)
                                                                                           ExtendedProperties.mainForm).
                                                                                              EnableTree()));
                                       if (_function == null)
                                           return;

                                       // These are three separate Invoke calls, so the tree is
                                       // disabled only briefly while the single child is added.
                                       ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>((EditorForm) ExtendedProperties.mainForm).DisableTree()));
                                       ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new FunctionParametersNode(_function))));
                                       ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                                   }
                                   catch (Exception exception)
                                   {
                                       // Errors are logged and swallowed; the tree is enabled
                                       // again if DisableTree ran before the throw.
                                       exception.LogException();
                                       ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                                   }
                               }
                           }).Start();
        }
    }
}
