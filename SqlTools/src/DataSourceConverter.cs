/*
 * Supplies suggested SQL Server data source names by listing the instances that
 * SqlDataSourceEnumerator finds on the network, formatting each as server or server\instance.
 * Exclusivity is not overridden, so the values are suggestions and free text stays allowed.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Sql;
using System.Data.SqlClient;

namespace SqlTools
{
    public class DataSourceConverter : System.ComponentModel.StringConverter
    {
        public DataSourceConverter()
            : base()
        {
        }

        public override bool GetStandardValuesSupported(System.ComponentModel.ITypeDescriptorContext context)
        {
            return true;
        }

        public override System.ComponentModel.TypeConverter.StandardValuesCollection GetStandardValues(System.ComponentModel.ITypeDescriptorContext context)
        {
            List<String> list = new List<String>();
            // Any enumeration failure is swallowed, so the result is an empty or partial list
            // rather than an exception.
            try
            {
                SqlDataSourceEnumerator instance = SqlDataSourceEnumerator.Instance;
                DataTable dataTable = instance.GetDataSources();
                foreach (DataRow rowBuffer in dataTable.Rows)
                {
                    // A default instance has an empty InstanceName, so only named instances get
                    // the backslash suffix; for example, SRV and SQLEXPRESS give SRV\SQLEXPRESS.
                    if (rowBuffer["InstanceName"].ToString() != string.Empty)
                    {
                        list.Add(rowBuffer["ServerName"] + @"\" + rowBuffer["InstanceName"]);
                    }
                    else
                    {
                        list.Add(rowBuffer["ServerName"].ToString());
                    }
                }
            }
            catch (Exception)
            {
            }
            return new System.ComponentModel.TypeConverter.StandardValuesCollection(list);
        }
    }
}
