namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables {
    /// <summary>
    /// Реализует перечисление типов ключей для таблицы.
    /// </summary>
    public enum KeyType {
        /// <summary>
        /// Первичный ключ.
        /// </summary>
        PrimaryKey = 0, 

        /// <summary>
        /// Внешний ключ.
        /// </summary>
        ForeignKey = 1, 

        /// <summary>
        /// Уникальный ключ.
        /// </summary>
        UniqueKey = 2 
    }
}
