/*
 * Tree node for one full-text catalog, built from the SMO object's Urn and Name, that shows the
 * FullTextCatalog image for both the normal and selected states.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Storage
{
    public class FullTextCatalogNode : SmoTreeNode
    {
        public FullTextCatalogNode(NamedSmoObject fullTextCatalog)
            : base(false, true, fullTextCatalog.Urn, fullTextCatalog.Name)
        {
            this.ImageKey = this.SelectedImageKey = this.SelectedImageKey = "FullTextCatalog";
        }
    }

}
