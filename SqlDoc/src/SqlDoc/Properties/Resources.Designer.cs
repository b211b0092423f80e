namespace SqlDoc.Properties {
    using System.Globalization;
    using System.Resources;

    /// <summary>
    /// The program's texts, image keys and paths, and the names of its embedded query definitions.
    /// </summary>
    internal class Resources {

        private static ResourceManager resourceMan;

        internal static CultureInfo Culture { get; set; }

        internal static ResourceManager ResourceManager {
            get {
                if (resourceMan == null) {
                    resourceMan = new ResourceManager("SqlDoc.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static string AppStartingCursorFile { get { return ResourceManager.GetString("AppStartingCursorFile", Culture); } }
        internal static string ArrowCursorFile { get { return ResourceManager.GetString("ArrowCursorFile", Culture); } }
        internal static string CSVFileDialogFilter { get { return ResourceManager.GetString("CSVFileDialogFilter", Culture); } }
        internal static string Check { get { return ResourceManager.GetString("Check", Culture); } }
        internal static string Check_1 { get { return ResourceManager.GetString("Check_1", Culture); } }
        internal static string ChmExtensionNotation { get { return ResourceManager.GetString("ChmExtensionNotation", Culture); } }
        internal static string Close { get { return ResourceManager.GetString("Close", Culture); } }
        internal static string CloseToolStripMenuItem { get { return ResourceManager.GetString("CloseToolStripMenuItem", Culture); } }
        internal static string Close_1 { get { return ResourceManager.GetString("Close_1", Culture); } }
        internal static string Column { get { return ResourceManager.GetString("Column", Culture); } }
        internal static string Column_1 { get { return ResourceManager.GetString("Column_1", Culture); } }
        internal static string Column_MssqlColumn { get { return ResourceManager.GetString("Column_MssqlColumn", Culture); } }
        internal static string Column_MssqlColumn_1 { get { return ResourceManager.GetString("Column_MssqlColumn_1", Culture); } }
        internal static string ConnectToolStripMenuItem { get { return ResourceManager.GetString("ConnectToolStripMenuItem", Culture); } }
        internal static string DatabaseNameScalarFunction { get { return ResourceManager.GetString("DatabaseNameScalarFunction", Culture); } }
        internal static string DefaultProjectName { get { return ResourceManager.GetString("DefaultProjectName", Culture); } }
        internal static string Delete { get { return ResourceManager.GetString("Delete", Culture); } }
        internal static string DialogTitle { get { return ResourceManager.GetString("DialogTitle", Culture); } }
        internal static string DocxExtensionNotation { get { return ResourceManager.GetString("DocxExtensionNotation", Culture); } }
        internal static string ExpressionComputedColumn { get { return ResourceManager.GetString("ExpressionComputedColumn", Culture); } }
        internal static string ExpressionComputedColumn_1 { get { return ResourceManager.GetString("ExpressionComputedColumn_1", Culture); } }
        internal static string ExpressionViewMask { get { return ResourceManager.GetString("ExpressionViewMask", Culture); } }
        internal static string ExpressionViewMask_1 { get { return ResourceManager.GetString("ExpressionViewMask_1", Culture); } }
        internal static string ExternalToolArgumentsFormat { get { return ResourceManager.GetString("ExternalToolArgumentsFormat", Culture); } }
        internal static string ExternalToolFileName { get { return ResourceManager.GetString("ExternalToolFileName", Culture); } }
        internal static string FolderClosedVariant0 { get { return ResourceManager.GetString("FolderClosedVariant0", Culture); } }
        internal static string FolderClosedVariant0_1 { get { return ResourceManager.GetString("FolderClosedVariant0_1", Culture); } }
        internal static string FolderClosedVariant2 { get { return ResourceManager.GetString("FolderClosedVariant2", Culture); } }
        internal static string FolderOpenedVariant0 { get { return ResourceManager.GetString("FolderOpenedVariant0", Culture); } }
        internal static string FolderOpenedVariant0_1 { get { return ResourceManager.GetString("FolderOpenedVariant0_1", Culture); } }
        internal static string FolderOpenedVariant2 { get { return ResourceManager.GetString("FolderOpenedVariant2", Culture); } }
        internal static string FolderVariant4 { get { return ResourceManager.GetString("FolderVariant4", Culture); } }
        internal static string FolderVariant4_1 { get { return ResourceManager.GetString("FolderVariant4_1", Culture); } }
        internal static string Function32 { get { return ResourceManager.GetString("Function32", Culture); } }
        internal static string Function32_1 { get { return ResourceManager.GetString("Function32_1", Culture); } }
        internal static string ImageListFile39 { get { return ResourceManager.GetString("ImageListFile39", Culture); } }
        internal static string ImageListFile40 { get { return ResourceManager.GetString("ImageListFile40", Culture); } }
        internal static string ImageListFile41 { get { return ResourceManager.GetString("ImageListFile41", Culture); } }
        internal static string ImageListFile42 { get { return ResourceManager.GetString("ImageListFile42", Culture); } }
        internal static string ImageListFile43 { get { return ResourceManager.GetString("ImageListFile43", Culture); } }
        internal static string ImageListFile44 { get { return ResourceManager.GetString("ImageListFile44", Culture); } }
        internal static string ImageListFile45 { get { return ResourceManager.GetString("ImageListFile45", Culture); } }
        internal static string ImageListFile47 { get { return ResourceManager.GetString("ImageListFile47", Culture); } }
        internal static string ImageListFile48 { get { return ResourceManager.GetString("ImageListFile48", Culture); } }
        internal static string ImageListFile49 { get { return ResourceManager.GetString("ImageListFile49", Culture); } }
        internal static string ImageListFile50 { get { return ResourceManager.GetString("ImageListFile50", Culture); } }
        internal static string ImageListFile51 { get { return ResourceManager.GetString("ImageListFile51", Culture); } }
        internal static string ImageListFile52 { get { return ResourceManager.GetString("ImageListFile52", Culture); } }
        internal static string ImageListKey39 { get { return ResourceManager.GetString("ImageListKey39", Culture); } }
        internal static string ImageListKey40 { get { return ResourceManager.GetString("ImageListKey40", Culture); } }
        internal static string ImageListKey41 { get { return ResourceManager.GetString("ImageListKey41", Culture); } }
        internal static string ImageListKey42 { get { return ResourceManager.GetString("ImageListKey42", Culture); } }
        internal static string ImageListKey43 { get { return ResourceManager.GetString("ImageListKey43", Culture); } }
        internal static string ImageListKey44 { get { return ResourceManager.GetString("ImageListKey44", Culture); } }
        internal static string ImageListKey45 { get { return ResourceManager.GetString("ImageListKey45", Culture); } }
        internal static string ImageListKey46 { get { return ResourceManager.GetString("ImageListKey46", Culture); } }
        internal static string ImageListKey47 { get { return ResourceManager.GetString("ImageListKey47", Culture); } }
        internal static string ImageListKey48 { get { return ResourceManager.GetString("ImageListKey48", Culture); } }
        internal static string ImageListKey49 { get { return ResourceManager.GetString("ImageListKey49", Culture); } }
        internal static string ImageListKey50 { get { return ResourceManager.GetString("ImageListKey50", Culture); } }
        internal static string ImageListKey52 { get { return ResourceManager.GetString("ImageListKey52", Culture); } }
        internal static string InformationAggregatorIsEmpty { get { return ResourceManager.GetString("InformationAggregatorIsEmpty", Culture); } }
        internal static string InformationAggregatorIsEmptyCaption { get { return ResourceManager.GetString("InformationAggregatorIsEmptyCaption", Culture); } }
        internal static string InformationConnected { get { return ResourceManager.GetString("InformationConnected", Culture); } }
        internal static string InformationConnecting { get { return ResourceManager.GetString("InformationConnecting", Culture); } }
        internal static string InformationDocumentation { get { return ResourceManager.GetString("InformationDocumentation", Culture); } }
        internal static string InformationDocumentationAggregatorIsEmpty { get { return ResourceManager.GetString("InformationDocumentationAggregatorIsEmpty", Culture); } }
        internal static string InformationDocumentationAggregatorIsEmptyCaption { get { return ResourceManager.GetString("InformationDocumentationAggregatorIsEmptyCaption", Culture); } }
        internal static string InformationDocumentationCompleted { get { return ResourceManager.GetString("InformationDocumentationCompleted", Culture); } }
        internal static string InformationIcon { get { return ResourceManager.GetString("InformationIcon", Culture); } }
        internal static string InformationIcon_1 { get { return ResourceManager.GetString("InformationIcon_1", Culture); } }
        internal static string Key { get { return ResourceManager.GetString("Key", Culture); } }
        internal static string NullObjectParameterErrorCaption { get { return ResourceManager.GetString("NullObjectParameterErrorCaption", Culture); } }
        internal static string NullObjectParameterErrorMessage { get { return ResourceManager.GetString("NullObjectParameterErrorMessage", Culture); } }
        internal static string ObjectExtendedProperty { get { return ResourceManager.GetString("ObjectExtendedProperty", Culture); } }
        internal static string ObjectExtendedProperty_1 { get { return ResourceManager.GetString("ObjectExtendedProperty_1", Culture); } }
        internal static string OpenFileDialogAddObjectsToAggregatorText { get { return ResourceManager.GetString("OpenFileDialogAddObjectsToAggregatorText", Culture); } }
        internal static string OpenToolStripMenuItem { get { return ResourceManager.GetString("OpenToolStripMenuItem", Culture); } }
        internal static string PageContentVariant0 { get { return ResourceManager.GetString("PageContentVariant0", Culture); } }
        internal static string PageContentVariant0_1 { get { return ResourceManager.GetString("PageContentVariant0_1", Culture); } }
        internal static string RefreshToolStripMenuItem { get { return ResourceManager.GetString("RefreshToolStripMenuItem", Culture); } }
        internal static string RegisterToolStripMenuItem { get { return ResourceManager.GetString("RegisterToolStripMenuItem", Culture); } }
        internal static string SaveToolStripMenuItem { get { return ResourceManager.GetString("SaveToolStripMenuItem", Culture); } }
        internal static string SchemaServerWizard { get { return ResourceManager.GetString("SchemaServerWizard", Culture); } }
        internal static string SchemaServerWizard_1 { get { return ResourceManager.GetString("SchemaServerWizard_1", Culture); } }
        internal static string ServerNameScalarFunction { get { return ResourceManager.GetString("ServerNameScalarFunction", Culture); } }
        internal static string ServerSysInfo { get { return ResourceManager.GetString("ServerSysInfo", Culture); } }
        internal static string SpClrObjectsInfo { get { return ResourceManager.GetString("SpClrObjectsInfo", Culture); } }
        internal static string SpFullDocumentation { get { return ResourceManager.GetString("SpFullDocumentation", Culture); } }
        internal static string SpGetTableStatistics { get { return ResourceManager.GetString("SpGetTableStatistics", Culture); } }
        internal static string SqlClrModuleParameters { get { return ResourceManager.GetString("SqlClrModuleParameters", Culture); } }
        internal static string SqlClrModules { get { return ResourceManager.GetString("SqlClrModules", Culture); } }
        internal static string SqlComputedColumnExpression { get { return ResourceManager.GetString("SqlComputedColumnExpression", Culture); } }
        internal static string SqlDataDistribution { get { return ResourceManager.GetString("SqlDataDistribution", Culture); } }
        internal static string SqlDependencies { get { return ResourceManager.GetString("SqlDependencies", Culture); } }
        internal static string SqlForeignKeyTableColumns { get { return ResourceManager.GetString("SqlForeignKeyTableColumns", Culture); } }
        internal static string SqlForeignKeys { get { return ResourceManager.GetString("SqlForeignKeys", Culture); } }
        internal static string SqlGeneratedClrMethods { get { return ResourceManager.GetString("SqlGeneratedClrMethods", Culture); } }
        internal static string SqlGetInsertStatement { get { return ResourceManager.GetString("SqlGetInsertStatement", Culture); } }
        internal static string SqlIndexesAndStatistics { get { return ResourceManager.GetString("SqlIndexesAndStatistics", Culture); } }
        internal static string SqlModuleMetadata { get { return ResourceManager.GetString("SqlModuleMetadata", Culture); } }
        internal static string SqlModules { get { return ResourceManager.GetString("SqlModules", Culture); } }
        internal static string SqlObjectProperties { get { return ResourceManager.GetString("SqlObjectProperties", Culture); } }
        internal static string SqlObjectsPropsAndExtEndedProps { get { return ResourceManager.GetString("SqlObjectsPropsAndExtEndedProps", Culture); } }
        internal static string SqlObjectsWithSqlDefinition { get { return ResourceManager.GetString("SqlObjectsWithSqlDefinition", Culture); } }
        internal static string SqlPartitionFunctions { get { return ResourceManager.GetString("SqlPartitionFunctions", Culture); } }
        internal static string SqlPartitionSchemes { get { return ResourceManager.GetString("SqlPartitionSchemes", Culture); } }
        internal static string SqlServerExtendedEventsConfigurationToolStripMenuItem { get { return ResourceManager.GetString("SqlServerExtendedEventsConfigurationToolStripMenuItem", Culture); } }
        internal static string SqlTableColumns { get { return ResourceManager.GetString("SqlTableColumns", Culture); } }
        internal static string SqlTableConstraintsChecks { get { return ResourceManager.GetString("SqlTableConstraintsChecks", Culture); } }
        internal static string SqlTablePartitioning { get { return ResourceManager.GetString("SqlTablePartitioning", Culture); } }
        internal static string SqlTrigger { get { return ResourceManager.GetString("SqlTrigger", Culture); } }
        internal static string SqlTriggerDefinitions { get { return ResourceManager.GetString("SqlTriggerDefinitions", Culture); } }
        internal static string SqlTrigger_1 { get { return ResourceManager.GetString("SqlTrigger_1", Culture); } }
        internal static string SqlUserObjectsExtIndexes { get { return ResourceManager.GetString("SqlUserObjectsExtIndexes", Culture); } }
        internal static string SqlUserObjectsExtKeys { get { return ResourceManager.GetString("SqlUserObjectsExtKeys", Culture); } }
        internal static string SqlUserObjectsExtended { get { return ResourceManager.GetString("SqlUserObjectsExtended", Culture); } }
        internal static string Table2 { get { return ResourceManager.GetString("Table2", Culture); } }
        internal static string Table2_1 { get { return ResourceManager.GetString("Table2_1", Culture); } }
        internal static string TableColumn { get { return ResourceManager.GetString("TableColumn", Culture); } }
        internal static string TableColumn_1 { get { return ResourceManager.GetString("TableColumn_1", Culture); } }
        internal static string TableFunction { get { return ResourceManager.GetString("TableFunction", Culture); } }
        internal static string TableFunction_1 { get { return ResourceManager.GetString("TableFunction_1", Culture); } }
        internal static string TableSuper { get { return ResourceManager.GetString("TableSuper", Culture); } }
        internal static string TableSuperVariant3 { get { return ResourceManager.GetString("TableSuperVariant3", Culture); } }
        internal static string TableView { get { return ResourceManager.GetString("TableView", Culture); } }
        internal static string TableView_1 { get { return ResourceManager.GetString("TableView_1", Culture); } }
        internal static string TempHhkFileNameName { get { return ResourceManager.GetString("TempHhkFileNameName", Culture); } }
        internal static string TempHhpFileName { get { return ResourceManager.GetString("TempHhpFileName", Culture); } }
        internal static string ToolStripMenu { get { return ResourceManager.GetString("ToolStripMenu", Culture); } }
        internal static string ToolStripMenuFile { get { return ResourceManager.GetString("ToolStripMenuFile", Culture); } }
        internal static string ToolStripMenuHelp { get { return ResourceManager.GetString("ToolStripMenuHelp", Culture); } }
        internal static string TreeViewFolder0 { get { return ResourceManager.GetString("TreeViewFolder0", Culture); } }
        internal static string TreeViewFolder1 { get { return ResourceManager.GetString("TreeViewFolder1", Culture); } }
        internal static string TreeViewVariant0 { get { return ResourceManager.GetString("TreeViewVariant0", Culture); } }
        internal static string TreeViewVariant0_1 { get { return ResourceManager.GetString("TreeViewVariant0_1", Culture); } }
        internal static string TreeViewVariant1 { get { return ResourceManager.GetString("TreeViewVariant1", Culture); } }
        internal static string TreeViewVariant4 { get { return ResourceManager.GetString("TreeViewVariant4", Culture); } }
        internal static string TreeViewVariant4_1 { get { return ResourceManager.GetString("TreeViewVariant4_1", Culture); } }
        internal static string Trigger { get { return ResourceManager.GetString("Trigger", Culture); } }
        internal static string Trigger_1 { get { return ResourceManager.GetString("Trigger_1", Culture); } }
        internal static string TsqlScalarFunction { get { return ResourceManager.GetString("TsqlScalarFunction", Culture); } }
        internal static string TsqlScalarFunctionSystem { get { return ResourceManager.GetString("TsqlScalarFunctionSystem", Culture); } }
        internal static string TsqlScalarFunctionSystem_1 { get { return ResourceManager.GetString("TsqlScalarFunctionSystem_1", Culture); } }
        internal static string TsqlScalarFunction_1 { get { return ResourceManager.GetString("TsqlScalarFunction_1", Culture); } }
        internal static string TsqlStoredProcedure { get { return ResourceManager.GetString("TsqlStoredProcedure", Culture); } }
        internal static string TsqlStoredProcedureSystem { get { return ResourceManager.GetString("TsqlStoredProcedureSystem", Culture); } }
        internal static string TsqlStoredProcedureSystem_1 { get { return ResourceManager.GetString("TsqlStoredProcedureSystem_1", Culture); } }
        internal static string TsqlStoredProcedure_1 { get { return ResourceManager.GetString("TsqlStoredProcedure_1", Culture); } }
        internal static string TsqlTableValuedFunction { get { return ResourceManager.GetString("TsqlTableValuedFunction", Culture); } }
        internal static string TsqlTableValuedFunctionSystem { get { return ResourceManager.GetString("TsqlTableValuedFunctionSystem", Culture); } }
        internal static string TsqlTableValuedFunctionSystem_1 { get { return ResourceManager.GetString("TsqlTableValuedFunctionSystem_1", Culture); } }
        internal static string TsqlTableValuedFunction_1 { get { return ResourceManager.GetString("TsqlTableValuedFunction_1", Culture); } }
        internal static string View { get { return ResourceManager.GetString("View", Culture); } }
        internal static string ViewImindexedView { get { return ResourceManager.GetString("ViewImindexedView", Culture); } }
        internal static string ViewImindexedView_1 { get { return ResourceManager.GetString("ViewImindexedView_1", Culture); } }
        internal static string View_1 { get { return ResourceManager.GetString("View_1", Culture); } }
        internal static string WindowsVistaAndAbove { get { return ResourceManager.GetString("WindowsVistaAndAbove", Culture); } }
        internal static string WindowsXpFramework { get { return ResourceManager.GetString("WindowsXpFramework", Culture); } }
        internal static string delete { get { return ResourceManager.GetString("DeleteFile", Culture); } }
        internal static string key { get { return ResourceManager.GetString("KeyFile", Culture); } }
    }
}
