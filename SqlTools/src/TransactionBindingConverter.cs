using System.ComponentModel;

namespace SqlTools
{
    /// <summary>
    /// Offers the transaction binding values that GetConnectionString recognises.
    /// </summary>
    public class TransactionBindingConverter : StringConverter
    {
        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }

        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            return new StandardValuesCollection(new string[] { "Implicit Unbind", "Explicit Unbind" });
        }
    }
}
