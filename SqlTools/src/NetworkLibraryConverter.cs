/*
 * Offers four network library names as suggested values for a string property, while still
 * accepting any other text.
 */
using System.ComponentModel;

namespace SqlTools
{
    public class NetworkLibraryConverter : StringConverter
    {
        public NetworkLibraryConverter()
            : base()
        {

        }

        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }

        /// <summary>
        /// Returning false keeps the list non-exclusive, so a user may type a library name that is
        /// not listed.
        /// </summary>
        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            return false;
        }

        public override System.ComponentModel.TypeConverter.StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            return new StandardValuesCollection(
                new string[]
                {
                    "dbmssocn",
                    "dbnetlpc",
                    "dbnmpntw",
                    "dbmsrpcn"
                });
        }
    }
}
