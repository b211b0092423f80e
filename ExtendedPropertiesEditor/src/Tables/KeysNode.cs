/*
 * Builds a table's Keys group on a background thread: primary keys first, then foreign keys, then
 * unique keys. Primary and unique keys come from the table's indexes, filtered by IndexKeyType,
 * and foreign keys come from ForeignKeys. Each UI change goes through Invoke on the main form,
 * under the shared expansion lock.
 */
using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ErrorLibrary;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
    public class KeysNode : SmoTreeNode, IExpandable
    {
        private readonly Table _table;

        public KeysNode(Table table)
            : base(true, false, null, "Keys")
        {
            _table = table;
        }

        #region IExpandable Members

        public void DynamicExpand()
        {
            var dynamicExpandThread = new Thread(() =>
            {
                lock (ExtendedProperties.lockObj)
                    try
                    {
                        // The tree is disabled only while the old children are cleared, and the
                        // additions below run with it enabled.
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Clear()));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));

                        // Adds a node for each index marked DriPrimaryKey, passing PrimaryKey so
                        // that KeyNode picks the primary-key icon.
                        foreach (
                            var index in
                                _table.Indexes.Cast<Index>().Where(a => a.IndexKeyType == IndexKeyType.DriPrimaryKey))
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Add(new KeyNode(index, KeyType.PrimaryKey))));

                        foreach (ForeignKey foreignKey in _table.ForeignKeys)
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Add(new KeyNode(foreignKey, KeyType.ForeignKey))));

                        foreach (
                            var index in
                                _table.Indexes.Cast<Index>().Where(a => a.IndexKeyType == IndexKeyType.DriUniqueKey))
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Add(new KeyNode(index, KeyType.UniqueKey))));
                    }
                    catch (Exception ex)
                    {
                        // Any failure, including one thrown inside an invoked delegate, is logged,
                        // and the children added so far stay in place.
                        ErrorLogger.WriteLog(ex);
                    }
            });

            dynamicExpandThread.Start();
        }

        #endregion
    }
}
