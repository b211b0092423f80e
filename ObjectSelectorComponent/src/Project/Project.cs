namespace ObjectSelectorComponent.Project
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml.Linq;
    using TestSwiches;

    /// <summary>
    /// Reads the project file that ObjectSelectorStorage.SaveProject writes, and restores the
    /// generation options it saved.
    /// </summary>
    public class Project
    {
        public ProjectEventArgs Parse(XElement project)
        {
            XElement options = project.Element("ProjectOptions");
            if (options != null)
            {
                DocumenterSwitches.DocumentDependencies = ExecutorSwitches.DocumentDependencies = (bool)options.Attribute("DocumentDependsOn");
                DocumenterSwitches.DocumentSql = ExecutorSwitches.DocumentSql = (bool)options.Attribute("DocumentSql");
                DocumenterSwitches.DocumentStatistics = ExecutorSwitches.DocumentStatistics = (bool)options.Attribute("DocumentStatistics");
            }
            return new ProjectEventArgs
            {
                ServerName = (string)project.Attribute("Name"),
                SelectedObjectsTreeData = project.Elements("Database").ToDictionary(
                    database => (string)database.Attribute("Name"),
                    database => database.Elements("Type").ToDictionary(
                        type => (string)type.Attribute("Name"),
                        type => type.Elements("ObjectId").Any() ? type.Elements("ObjectId").Select(id => id.Value).ToList() : null))
            };
        }
    }
}
