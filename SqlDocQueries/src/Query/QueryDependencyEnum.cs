/*
 * Declares four plain enum values, numbered zero to three by default.
 */
namespace SqlDocQueries.Query
{
    public enum QueryDependencyEnum
    {
        DatabaseName ,
        DatabaseNames,
        Query, 
        Nothing
    }
}
