using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using Microsoft.SqlServer.Management.Smo;
using SqlDocQueries.Extensions;

namespace SqlDocQueries.Extensions
{
static public class Extensions
{
/// <summary>
/// Runs the action on each item in enumeration order. An empty sequence does nothing.
/// </summary>
static public void ForAll<T>(this IEnumerable<T>  items,Action<T> action)
{
foreach(T item in items)
{
action.Invoke(item);
}
}
static public void ForAll(this DataTable  items,Action<DataRow> action)
{
foreach(DataRow item in items.Rows)
{
action.Invoke(item);
}
}
}
}
namespace SqlDocQueries
{
/// <summary>
/// A class that will map to the parameter json data.
/// </summary>
public class Parameter
{
string mdb;string mxy;string mac;object mio;
/// <summary>
/// The db type of the item.
/// </summary>
/// <remarks>A value that can be used to decode objects from json.</remarks>
public string DbType{get{return mdb;}set{mdb=value;}}
/// <summary>
/// the C# name of the parameter to be passed.
/// </summary>
/// <remarks>A value that can be used to decode objects from json.</remarks>
public string Name{get{return mxy;}set{mxy=value;}}
/// <summary>
/// Direction of a parameter, e.g output, input.
/// </summary>
/// <remarks>A value that can be used to decode objects from json.</remarks>
public string Direction{get{return mac;}set{mac=value;}}
/// <summary>
/// an opaque object that can be used to extract the value of a parameter.
/// </summary>
/// <remarks>A value that can be used to decode objects from json.</remarks>
public object Value{get{return mio;}set{mio=value;}}
/// <summary>
/// converts the db type name string in "DbType" property to a native DbType object.
/// </summary>
public SqlDbType GetDbType()
{
SqlDbType dbType=SqlDbType.VarChar;
foreach (SqlDbType item in Enum.GetValues(typeof(SqlDbType)))
{
// An exact, case-sensitive match is tried first because the substring pass below would map "Int"
// to BigInt, which comes earlier in the enum than Int.
if (item.ToString() == this.DbType)
{
return item;
}
}
// Fallback: the first enum name containing DbType wins, in enum value order. VarChar is kept when
// nothing matches. A null DbType makes IndexOf throw.
foreach (SqlDbType item in Enum.GetValues(typeof(SqlDbType)))
{
if (item.ToString().IndexOf(this.DbType) >= 0)
{
dbType= item;
break;
}
}
return dbType;
}
/// <summary>
/// converts the parameter direction name string in "Direction" property to a native ParameterDirection object.
/// </summary>
public ParameterDirection GetDirection()
{
ParameterDirection direction=ParameterDirection.Input;
// Only a substring match, in enum value order (Input, Output, InputOutput, ReturnValue), so
// "Output" resolves to Output before InputOutput. Input is kept when nothing matches, and a null
// Direction throws.
foreach (ParameterDirection item in Enum.GetValues(typeof(ParameterDirection)))
{
if (item.ToString().IndexOf(this.Direction) >= 0)
{
direction= item;
break;
}
}
return direction;
}
/// <summary>
/// Returns a value computed from the execution context for certain parameter names, and the stored
/// Value for all others.
/// </summary>
public object ParameterHelper(String dbName,IEnumerable<String> dbNames)
{
// One name yields the current database name. Another yields the database list joined into one
// string with outer commas trimmed. A null list gives an empty string.
if(Name=="HP"){return dbName;}else if(Name=="v3HZ4"){StringBuilder sbr=new StringBuilder();if(dbNames!=null){dbNames.ForAll(s=>sbr.Append(string.Format("lGUU1",  s)));}return sbr.ToString().Trim(',');}
            return Value;
        }
}
}
namespace SqlDocQueries.Query
{
/// <summary>
/// A dictionary of result sets, grouped by name and keyed by index.
/// </summary>
public class ComplexResult:Dictionary<string, Dictionary<int, ResultSet>>{}
}
namespace SqlDocQueries.Query.Executors
{
/// <summary>
/// This class specifies details for a list of queries to execute in a database.
/// </summary>
public class ExecutionContext
{
IEnumerable<String> CP;SqlConnection GE;String DA;QueryList JQ;Database VB;
/// <summary>
/// A list of DB names, used to fill parameters that take the database list.
/// </summary>
public IEnumerable<String> DatabaseList{get{return CP;}set{CP=value;}}
/// <summary>
/// The SQL connection object used to run queries.
/// </summary>
public SqlConnection Connection{get{return GE;}set{GE=value;}}
/// <summary>
/// The current database the connection has open.
/// </summary>
public String CurrentDatabase{get{return DA;}set{DA=value;}}
/// <summary>
/// A list of queries to run
/// </summary>
public QueryList Queries{get{return JQ;}set{JQ=value;}}
/// <summary>
/// SMO Database helper object.
/// </summary>
public Database Database{get{return VB;}set{VB=value;}}
}
}
