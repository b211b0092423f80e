/*
 * Tree node for a single file, taking any named SMO object and showing it with the "File" image in
 * normal, selected and state slots.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Files
{
    public class FileNode : SmoTreeNode
    {
        public FileNode(NamedSmoObject file)
            : base(false, true, file.Urn, file.Name)
        {
            ImageKey = "File";
            SelectedImageKey = "File";
            StateImageKey = "File";
        }
    }
}
