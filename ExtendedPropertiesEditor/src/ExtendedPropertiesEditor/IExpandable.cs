namespace ExtendedPropertiesEditor {
    /// <summary>
    /// Интерфейс для узлов дерева, которые заполняются динамически при раскрытии их родителя.
    /// </summary>
    public interface IExpandable {
        /// <summary>
        /// Динамически заполняет дочерние узлы дерева.
        /// </summary>
        void DynamicExpand();
    }
}
