using System;
using System.Collections.Generic;
using ErrorLibrary;

namespace SqlDocQueries.Query
{
    /// <summary>
    /// class for custom dictionary to hold results of a query.
    /// </summary>
    public class SimpleResult : Dictionary<Int32, ResultSet>
    {
    }
}
