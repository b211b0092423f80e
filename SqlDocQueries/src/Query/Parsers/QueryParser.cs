/*
 * Builds a QueryList from XML query definitions, taken either from embedded resources or from
 * streams the caller supplies. Each document is loaded, passed through XmlEncryption.DecryptXml
 * and scanned for Query elements. Every Query becomes a QueryInfo with its dependency settings,
 * flags and two versioned QueryDetails, and AbstractQuery.CreateQuery then turns it into a query
 * stored under its Key. Errors are logged and sent rather than thrown, at three levels: a bad
 * Query, a bad document, or the whole run. So a caller always gets a QueryList back, possibly
 * partial or empty.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using ErrorLibrary;
using SqlDocQueries.Query.Queries;

namespace SqlDocQueries.Query.Parsers
{
    public class QueryParser
    {
        /// <summary>
        /// streams and resourceNames are walked in parallel by position: streams[i] is parsed and
        /// labelled with resourceNames[i]. If there are fewer streams than names, the indexer
        /// throws. The outer catch then logs it, stops the loop and returns the queries gathered so
        /// far.
        /// </summary>
        public static QueryList ProceedAllQueries2(List<Stream> streams, List<string> resourceNames)
        {
            var result = new QueryList();
            try
            {
                int count = 0;
                foreach (var resName in resourceNames)
                {
                    ProceedXMLFile(streams[count], result, resName);

                    count++;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.LogAndSendFile(ex);
            }
            return result;
        }

        /// <summary>
        /// Reads resources from the assembly that called this method, not from the one that
        /// declares it. Only names starting with the SqlDocQueries.Queries. prefix are parsed, in
        /// the order GetManifestResourceNames returns them.
        /// </summary>
        public static QueryList ProceedAllQueries()
        {
            var result = new QueryList();
            try
            {
                var currentAssembly = Assembly.GetCallingAssembly();
                var resNames = currentAssembly.GetManifestResourceNames();
                foreach (var resName in resNames)
                {
                    if (resName.StartsWith("SqlDocQueries.Queries."))
                    {
                        var resourceStreamInformation = currentAssembly.GetManifestResourceStream(resName);
                        ProceedXMLFile(resourceStreamInformation,result, resName);
                    }

                }
            }
            catch (Exception ex)
            {
                ErrorLogger.LogAndSendFile(ex);
            }
            return result;
        }

        /// <summary>
        /// Adds every valid Query element of one document to result. A failing Query is logged with
        /// its name and skipped, so the following Query elements are still read. A failure to load
        /// or decrypt the document skips the whole resource.
        /// </summary>
        private static void ProceedXMLFile(Stream resourceStreamInformation, QueryList result, string resName)
        {
            // Holds the last name assigned at the point below. If parsing fails before that point,
            // the error message carries the previous query's name, or an empty one for the first
            // query.
            string queryName = string.Empty;
            try
            {
                var xDocument = XDocument.Load(resourceStreamInformation);
                xDocument = XmlEncryption.DecryptXml(xDocument, "YOUR-XML-DECRYPTION-KEY");

                // Descendants finds Query elements at any depth, not only direct children of the
                // root.
                var queries = xDocument.Descendants("Query");
                foreach (var xElement in queries)
                {
                    try
                    {
                        var attribute = xElement.Attribute("DependsOn");
                        var dependsOn = ConvertQueryDependency(attribute);
                        var xAttribute = xElement.Attribute("DependsOnQuery");
                        // Unlike the dependency kind, the dependency query name and column names
                        // are trimmed.
                        var dependsOnQuery = xAttribute != null ? xAttribute.Value.Trim() : string.Empty;
                        var dependsOnDatabaseColumnName = xElement.Attribute("DependsOnDatabaseColumnName");
                        var dependsOnColumnNames = dependsOnDatabaseColumnName != null
                            ? dependsOnDatabaseColumnName.Value.Trim()
                            : string.Empty;
                        var serverQuery = xElement.Attribute("RunScripter");
                        // A flag that is absent means false. bool.Parse accepts True or false in
                        // any letter case, but any other text throws, and that loses the whole
                        // Query.
                        var runScripter = serverQuery != null && bool.Parse(serverQuery.Value.Trim());
                        var hirarchie = xElement.Attribute("BuildTree");
                        var buildTree = hirarchie != null && bool.Parse(hirarchie.Value.Trim());
                        var runStatistics = xElement.Attribute("RunStatistics");
                        var runStatisticCollectorAfter = runStatistics != null && bool.Parse(runStatistics.Value.Trim());
                        var xObjectTypesAttribute = xElement.Attribute("DatabaseObjectTypes");
                        var dbObjectTypes = xObjectTypesAttribute != null ? xObjectTypesAttribute.Value.Trim() : string.Empty;
                        var dbObjectTypesAttribute = xElement.Attribute("DatabaseObjectTypesColumnName");
                        var dbObjectColumnName = dbObjectTypesAttribute != null ? dbObjectTypesAttribute.Value.Trim() : string.Empty;
                        var realDbObjectTypesAttribute = xElement.Attribute("RealDatabaseObjectTypesColumnName");
                        var realDbObjectColumnName = realDbObjectTypesAttribute != null ? realDbObjectTypesAttribute.Value.Trim() : string.Empty;

                        var isServerQueryString = xElement.Attribute("IsServerQuery");
                        // IsServerQuery is the one flag that means true when it is absent.
                        var isServerQueryText = isServerQueryString != null ? isServerQueryString.Value.Trim() : "true";
                        var isServerQuery = bool.Parse(isServerQueryText);


                        var queryDependency = new QueryDependency
                        {
                            DependsOn = dependsOn,
                            QueryName = dependsOnQuery,
                            ColumnNames = new List<string>(dependsOnColumnNames.Split(','))
                        };
                        var name = xElement.Element("Name");
                        var nameText = name != null ? name.Value.Trim() : string.Empty;
                        var parentObjectIdColumnName = xElement.Attribute("ParentObjectIdColumnName");
                        var parentObjectIdColumnNameText = parentObjectIdColumnName != null
                            ? parentObjectIdColumnName.Value.Trim()
                            : string.Empty;
                        queryName = nameText;
                        if (string.IsNullOrEmpty(nameText))
                        {
                            // A missing or blank Name, Key or QueryVersions rejects the query
                            // through the per-query catch below.
                            throw new SqlDocException("QueryParser.ProceedXMLFile", "Could not extract name for query", null);
                        }
                        var xKey = xElement.Element("Key");
                        var xKeyText = xKey != null ? xKey.Value.Trim() : string.Empty;
                        if (string.IsNullOrEmpty(xKeyText))
                        {
                            throw new SqlDocException("QueryParser.ProceedXMLFile", "Could not extract key for query " + nameText, null);
                        }

                        var xDescription = xElement.Element("Description");
                        var description = xDescription != null ? xDescription.Value.Trim() : string.Empty;

                        var xQueryVersions = xElement.Element("QueryVersions");
                        if (xQueryVersions == null)
                        {
                            throw new SqlDocException("QueryParser.ProceedXMLFile", "Could not extract QueryVersions for query " + nameText, null);
                        }

                        // Both QueryVersion2005 and QueryVersion2008 must exist. If either is
                        // absent, ConvertQueryDetails receives null and throws, and the query is
                        // skipped.
                        var queryVersion2005 = xQueryVersions.Element("QueryVersion2005");
                        var querydetails2005 = ConvertQueryDetails(queryVersion2005);
                        queryVersion2005 = xQueryVersions.Element("QueryVersion2008");
                        var querydetails2008 = ConvertQueryDetails(queryVersion2005);

                        var queryinfo = new QueryInfo
                                            {
                                                Name = nameText,
                                                Key = xKeyText,
                                                IsServerQuery = isServerQuery,
                                                Dependency = queryDependency,
                                                Description = description,
                                                Version2005 = querydetails2005,
                                                Version2008 = querydetails2008,
                                                RunScripter = runScripter,
                                                BuildTree = buildTree,
                                                Statistics = runStatisticCollectorAfter,   
                                                DatabaseObjectTypes = dbObjectTypes,
                                                DatabaseObjectTypesColumnName = dbObjectColumnName,
                                                RealDatabaseObjectTypesColumnName = realDbObjectColumnName,
                                                ParentObjectIdColumnName = parentObjectIdColumnNameText
                                            };

                        // AbstractQuery.CreateQuery chooses the concrete query from the filled
                        // QueryInfo, so every field has to be set before this call.
                        var query = AbstractQuery.CreateQuery(queryinfo);
                        // Dictionary.Add throws on a duplicate key. The first query with that Key
                        // stays, and the later one is logged as an error.
                        result.QueryDictionary.Add(xKeyText, query);
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.LogAndSendFile(new SqlDocException("QueryParser.ProceedAllQueries", string.Format("Error in WC query {0}",
                                                                                                  queryName), ex));
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached when the stream cannot be loaded as XML or decryption fails. Queries
                // added from this document before the failure stay in result.
                ErrorLogger.LogAndSendFile(new SqlDocException("QueryParser.ProceedAllQueries", string.Format("Error in {0}", resName), ex));
            }
        }

        /// <summary>
        /// Turns one QueryVersion element into QueryDetails. Non-empty SQL and Type children are
        /// required, as is a ResultSetColumn container. Any missing required part throws, and the
        /// calling query is rejected.
        /// </summary>
        private static QueryDetails ConvertQueryDetails(XContainer xQueryVersion)
        {
            var xSql = xQueryVersion.Element("SQL");
            var sql = xSql != null ? xSql.Value.Trim() : string.Empty;
            if (string.IsNullOrEmpty(sql))
            {
                throw new SqlDocException("QueryParser.ProceedXMLFile",
                                          "Could not extract sql for query " +
                                          "", null);
            }

            var xType = xQueryVersion.Element("Type");
            var type = xType != null ? xType.Value.Trim() : string.Empty;
            if (string.IsNullOrEmpty(type))
            {
                throw new SqlDocException("QueryParser.ProceedXMLFile",
                                                          "Could not extract type for query " +
                                                          "", null);
            }


            // Parameters are optional. Each nested Parameter element under the outer Parameter
            // container must carry non-empty DbType, Name, Direction and Value attributes.
            var xParameters = xQueryVersion.Element("Parameter");
            var parameterList = new List<Parameter>();
            var resultSet = new ResultSet();
            if (xParameters != null)
            {
                // Descendants searches only below the container, so the container itself is never
                // taken as a parameter.
                foreach (var xParameter in xParameters.Descendants("Parameter"))
                {
                    var attribute = xParameter.Attribute("DbType");
                    var dbType = attribute != null ? attribute.Value.Trim() : string.Empty;
                    var xAttribute = xParameter.Attribute("Name");
                    var name = xAttribute != null ? xAttribute.Value.Trim() : string.Empty;
                    var xAttribute1 = xParameter.Attribute("Direction");
                    var direction = xAttribute1 != null ? xAttribute1.Value.Trim() : string.Empty;
                    var xAttribute2 = xParameter.Attribute("Value");
                    var value = xAttribute2 != null ? xAttribute2.Value.Trim() : string.Empty;

                    if (string.IsNullOrEmpty(dbType) || string.IsNullOrEmpty(name) || string.IsNullOrEmpty(direction) || string.IsNullOrEmpty(value))
                    {
                        throw new SqlDocException("QueryParser.ProceedXMLFile",
                                                  "Parameter correct", null);

                    }
                    parameterList.Add(new Parameter { DbType = dbType, Name = name, Direction = direction, Value = value });
                }
            }
            // The container is required, but it may hold no columns, which gives an empty
            // ResultSet. Each column needs a non-empty Name, DbType and Header.
            var xResultSetColumns = xQueryVersion.Element("ResultSetColumn");
            if (xResultSetColumns == null)
            {
                throw new SqlDocException("QueryParser.ProceedXMLFile",
                                          "No Result set",
                                          null);
            }

            foreach (XElement xResultSetColumn in xResultSetColumns.Descendants("ResultSetColumn"))
            {
                var attribute = xResultSetColumn.Attribute("Name");
                var name = attribute != null ? attribute.Value.Trim() : string.Empty;
                var attribute1 = xResultSetColumn.Attribute("DbType");
                var rsType = attribute1 != null ? attribute1.Value.Trim() : string.Empty;
                var xAttribute = xResultSetColumn.Attribute("Header");
                var header = xAttribute != null ? xAttribute.Value.Trim() : string.Empty;
                if (string.IsNullOrEmpty(name)
                    || string.IsNullOrEmpty(rsType)
                    || string.IsNullOrEmpty(header))
                {
                    throw new SqlDocException(
                        "QueryParser.ProceedXMLFile", "Could not extract attribute Name, Type or Header for from ResultSetColumn", null);
                }
                resultSet.ResultSetColumns.Add(new ResultSetColumn { Header = header, Type = rsType, Name = name });
            }
            return new QueryDetails
            {
                QueryText = sql,
                QueryType = type == "SQLText" ? CommandType.StoredProcedure : CommandType.Text,
                ResultSet = resultSet,
                Parameters = parameterList
            };
        }

        /// <summary>
        /// Maps the DependsOn attribute to QueryDependencyEnum using exact, case-sensitive,
        /// untrimmed matches. A missing, empty or unknown value gives Nothing, so " Query" with a
        /// leading space also becomes Nothing.
        /// </summary>
        private static QueryDependencyEnum ConvertQueryDependency(XAttribute querydependency)
        {
            if (querydependency != null && !string.IsNullOrEmpty(querydependency.Value))
            {
                switch (querydependency.Value)
                {
                    case "Query":
                        return QueryDependencyEnum.Query;

                    case "DatabaseName":
                        return QueryDependencyEnum.DatabaseName;

                    case "DatabaseNames":
                        return QueryDependencyEnum.DatabaseNames;

                    default:
                        return QueryDependencyEnum.Nothing;
                }
            }
            return QueryDependencyEnum.Nothing;
        }
    }
}
