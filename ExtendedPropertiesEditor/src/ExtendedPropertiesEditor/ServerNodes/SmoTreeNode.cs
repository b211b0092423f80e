using System.Windows.Forms;

namespace ExtendedPropertiesEditor.ServerNodes {
    /// <summary>
    /// Базовый класс для узлов дерева-представлений SMO.
    /// </summary>
    public class SmoTreeNode: TreeNode, IEditable {
        /// <summary>
        /// Инициализирует новый экземпляр класса SmoTreeNode.
        /// </summary>
        /// <param name="isParent">Является ли узлом с динамическим расширением.</param>
        /// <param name="isExtendedPropertiesHost">Является ли узлом, для которого можно задавать свойства и комментарии.</param>
        /// <param name="name">Ключ узла.</param>
        /// <param name="text">Текст узла, который отображается пользователю.</param>
        public SmoTreeNode(bool isParent, bool isExtendedPropertiesHost, string name, string text) {
            // An empty child makes the tree show an expand marker before any children are loaded;
            // expansion later clears it. Invoke is used because nodes are constructed on worker
            // threads.
            if (isParent) {
                ExtendedProperties.mainForm.Invoke(
                    new MethodInvoker(() => Nodes.Add(string.Empty)));
            }

            IsEditable = isExtendedPropertiesHost;

            // Name is set only for editable nodes, so non-editable nodes keep an empty key and
            // GetSmoName returns it.
            if (IsEditable) {
                Name = name;
            }

            Text = text;
        }

        private bool m_editable;

        /// <summary>
        /// Возвращает или задает значение, определяющее является ли текущий узел
        /// редактируемым (редактируемый значит, что для узла можно добавлять свойства
        /// и комментарии).
        /// </summary>
        public bool IsEditable {
            get {
                return m_editable;
            }

            set {
                m_editable = value;
            }
        }

        #region IEditable Members

        /// <summary>
        /// Возвращает имя редактируемого узла. В случае, если узлом
        /// является редактируемый элемент, он должен определить это свойство.
        /// </summary>
        /// <returns>Имя редактируемого элемента.</returns>
        public string GetSmoName() {
            return Name;
        }

        /// <summary>
        /// Возвращает полное имя редактируемого узла. В случае, если узлом
        /// является редактируемый элемент, он должен определить это свойство.
        /// </summary>
        /// <returns>Полное имя редактируемого элемента.</returns>
        public string GetSmoFullName() {
            // FullPath is built from the Text of each ancestor joined by the tree's path
            // separator, so it needs the node to be attached to a tree and depends on display text
            // rather than Name.
            return FullPath;
        }

        /// <summary>
        /// Возвращает текст для редактируемого узла. В случае, если редактируемый
        /// узел не соответствует объекту SMO, тогда необходимо определить его текст
        /// </summary>
        /// <returns>Текст для редактируемого элемента.</returns>
        public string GetSmoText() {
            return Text;
        }

        #endregion
    }
}
