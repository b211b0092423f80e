/*
 * Process-wide static flags that any code can change; only DocumentSql starts true.
 */
namespace TestSwiches
{
    public class DocumenterSwitches
    {
		static public bool DocumentSql = true;
		static public bool DocumentDependencies = false;
		static public bool DocumentStatistics = false;
    }
}
