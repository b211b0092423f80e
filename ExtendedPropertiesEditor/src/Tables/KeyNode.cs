/*
 * A leaf node for a primary, foreign or unique key, keyed by its Urn and named after the key.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
    public class KeyNode : SmoTreeNode
    {
        public KeyNode(NamedSmoObject key, KeyType indexKeyType)
            : base(false, true, key.Urn, key.Name)
        {
            // Only PrimaryKey gets its own icon, and every other KeyType uses key.ico.
            if (indexKeyType == KeyType.PrimaryKey)
            {
                ImageKey = "primaryKey.ico";
                SelectedImageKey = "primaryKey.ico";
                StateImageKey = "primaryKey.ico";
            }
            else
            {
                ImageKey = "key.ico";
                SelectedImageKey = "key.ico";
                StateImageKey = "key.ico";
            }
        }
    }
}
