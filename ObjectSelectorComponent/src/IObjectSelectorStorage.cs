using System;
using System.Collections.Generic;
using System.Linq;
using SqlDocQueries;
using ObjectSelectorComponent.TreeView;
using System.Windows.Forms;
using ObjectSelectorComponent.Project;
namespace ObjectSelectorComponent
{
    /// <summary>
    /// Common storage interface.
    /// </summary>
    public interface IObjectSelectorStorage
    {
        /// <summary>
        /// Gets list of queries to run for specific type.
        /// This list should be customizible.
        /// For database type this method should subscribe to remove database object from list of documented.
        /// </summary>
        /// <param name="type">Type of object.</param>
        /// <param name="originalList">Original list of queries.</param>
        /// <returns>List of queries.</returns>
        QueryList GetQueries(string database, DocumentedTypes type, QueryList originalList);
        /// <summary>Checks if object with specified database, type and id is documented.</summary>
        bool CheckIfDocumentObject(string databaseName, string type, string objectId); //this is for database action, to remove the item from the tree if it selected.
        /// <summary>
        /// Get all saved queries results.
        /// This should provide queries in a order by which they will be saved.
        /// </summary>
        /// <returns>Dictionary with ripe to save execution results for each collected query.</returns>
        Dictionary<string, List<string>> GetQueriesToExecute(bool process);
        /// <summary>Checks is storage has any object to save.</summary>
        bool HasObjects();
        /// <summary>
        /// Same as 'HasObjects', but don't load objects to memory for meassuring the length.
        /// Must be executed before Collecting process!
        /// </summary>
        bool HasObjectsNoSave();
        /// <summary>Save project file to specified location.</summary>
        void SaveProject(string fileName);
        /// <summary>
        /// Loads project from file. Returns settings.
        /// </summary>
        ProjectEventArgs LoadProject(string fileName);
        /// <summary>
        /// Loads project from file. Returns output path. Used by console
        /// </summary>
        string LoadProjectConsole(string fileName);
        /// <summary>Gets all object ids from specified type and db.</summary>
        List<string> GetSelectedObjectIds(string type, string db);
        /// <summary>Gets count of specified object if added to collecting process.</summary>
        int GetObjectIdCount(string db, DocumentedTypes documentedType, string id);
    }
    
}
