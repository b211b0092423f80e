/*
 * Leaf tree node for one function parameter, built from its Urn and Name; it sets no image keys.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class FunctionParameterNode : SmoTreeNode
    {
        public FunctionParameterNode(NamedSmoObject parameter) : base(false, true, parameter.Urn, parameter.Name)
        {
        }
    }
}
