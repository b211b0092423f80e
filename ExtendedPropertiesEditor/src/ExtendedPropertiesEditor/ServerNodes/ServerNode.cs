/*
 * Turns a server entry into a tree node that can be expanded: the base constructor adds a
 * placeholder child, and DynamicExpand later swaps it for a single DatabasesNode. Expansion runs
 * on a background thread, holds ExtendedProperties.Lock, and sends every change to the nodes
 * through the main form's Invoke.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using ExtendedPropertiesEditor.ServerNodes.Databases;

namespace ExtendedPropertiesEditor.ServerNodes {
    /// <summary>
    /// Реализует узел дерева, представляющий SQL-сервер.
    /// </summary>
    public class ServerNode: SmoTreeNode, IExpandable {
        /// <summary>
        /// Инициализирует новый экземпляр класса ServerNode.
        /// </summary>
        /// <param name="name">SQL-сервер.</param>
        /// <param name="text">Текст узла, который отображается пользователю.</param>
        public ServerNode(string name, string text) : base(true, false, name, text) {
            ImageKey = SelectedImageKey = StateImageKey = "ServerImage";
        }

        #region IExpandable Members

        /// <summary>
        /// Динамически заполняет дочерние узлы дерева.
        /// </summary>
        public void DynamicExpand() {
            // DynamicExpand returns as soon as the thread starts, so the children appear later.
            new Thread(
                () => {
                          // Shares the lock with other expansions, so they run one at a time.
                          lock (ExtendedProperties.Lock) {
                              try {
                                  // Runs on the form's thread, where tree nodes must be changed.
                                  // This clears the empty placeholder child.
                                  ExtendedProperties.mainForm.Invoke(
                                      new MethodInvoker(() => Nodes.Clear()));
                                  ExtendedProperties.mainForm.Invoke(
                                      new MethodInvoker(
                                          () =>
                                          Nodes.Add(
                                              new DatabasesNode())));
                              } catch (Exception ex) {
                                  // Without this catch, an exception on this thread would end the
                                  // process.
                                  ErrorLibrary.Error.Log(ex);
                              }
                          }
                      }).Start();
        }

        #endregion
    }
}
