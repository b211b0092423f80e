using System.ComponentModel;

namespace SqlTools
{
    /// <summary>
    /// Offers the type system versions that GetConnectionString recognises.
    /// </summary>
    public class TypeSystemVersionConverter : StringConverter
    {
        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }

        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            return new StandardValuesCollection(new string[] { "Latest", "SQL Server 2005", "SQL Server 2000" });
        }
    }
}
