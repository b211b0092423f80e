/*
 * Static flags stored apart from the same-named DocumenterSwitches fields; only DocumentSql starts
 * true.
 */
namespace TestSwiches
{
    public class ExecutorSwitches
    {
		static public bool DocumentSql = true;
		static public bool DocumentDependencies = false;
		static public bool DocumentStatistics = false;
    }
}
