using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Views {
    /// <summary>
    /// Реализует узел дерева, в котором отображаются представления базы данных.
    /// </summary>
    public class ViewsNode: SmoTreeNode, IExpandable {
        /// <summary>
        /// База данных, в которой отображают представления.
        /// </summary>
        private readonly Database m_database;

        /// <summary>
        /// Инициализирует новый экземпляр класса ViewsNode.
        /// </summary>
        /// <param name="database">
        /// База данных, в которой отображают представления.
        /// </param>
        public ViewsNode(Database database) : base(true, false, null, "Представления") {
            m_database = database;
        }

        #region IExpandable Members

        /// <summary>
        /// Динамически заполняет дочерние узлы дерева.
        /// </summary>
        public void DynamicExpand() {
            // The children are loaded on a separate thread so SMO enumeration does not block the
            // UI; every change to nodes or the form is marshalled back through Invoke on the main
            // form.
            new Thread(
                () => {
                          // The shared lock allows only one expansion at a time, so two expanding
                          // nodes cannot interleave their Clear and Add calls.
                          lock (ExtendedProperties.Lock) {
                              try {
                                  ExtendedProperties.mainForm.Invoke(new MethodInvoker(DisableForm));
                                  // Clearing removes the empty placeholder child added by the base
                                  // constructor, and any views from an earlier expansion.
                                  ExtendedProperties.mainForm.Invoke(
                                      new MethodInvoker(() => Nodes.Clear()));
                                  ExtendedProperties.mainForm.Invoke(new MethodInvoker(EnableForm));

                                  // With no database the node stays empty but the tree has already
                                  // been re-enabled above.
                                  if (m_database == null) {
                                      return;
                                  }

                                  ExtendedProperties.mainForm.Invoke(new MethodInvoker(DisableForm));

                                  // Enumerating m_database.Views queries the server, which is why
                                  // the tree stays disabled until the loop ends.
                                  foreach (Microsoft.SqlServer.Management.Smo.View view in m_database.Views) {
                                      bool isSystemObject = view.IsSystemObject;
                                      // System views are skipped, so only user views get child
                                      // nodes.
                                      if (!isSystemObject) {
                                          ExtendedProperties.mainForm.Invoke(
                                              new MethodInvoker(
                                                  () => Nodes.Add(new ViewNode(view))));
                                      }
                                  }

                                  ExtendedProperties.mainForm.Invoke(new MethodInvoker(EnableForm));
                              } catch (Exception ex) {
                                  // Any exception, including one from the server query, is logged
                                  // here, and the tree is enabled again.
                                  ErrorLibrary.Error.Log(ex);
                                  ExtendedProperties.mainForm.Invoke(new MethodInvoker(EnableForm));
                              }
                          }
                      }).Start();
        }

        #endregion

        /// <summary>
        /// Вызывает основную форму для отключения дерева.
        /// </summary>
        private static void DisableForm() {
            ((EditorForm)ExtendedProperties.mainForm).DisableTree();
        }

        /// <summary>
        /// Вызывает основную форму для включения дерева.
        /// </summary>
        private static void EnableForm() {
            ((EditorForm)ExtendedProperties.mainForm).EnableTree();
        }
    }
}
