using System;
using ErrorLibrary;

namespace ExtendedPropertiesEditor
{
    // The editor's own names for reporting an exception; each writes it to ErrorLibrary's log.

    public static class ExceptionHandler
    {
        public static void Handle(Exception exception)
        {
            ErrorLogger.Log(exception);
        }
    }

    public static class ErrorLib
    {
        public static void LogError(Exception exception)
        {
            ErrorLogger.Log(exception);
        }
    }

    public static class ExceptionExtensions
    {
        public static void LogException(this Exception exception)
        {
            ErrorLogger.Log(exception);
        }
    }
}

namespace ExtendedPropertiesEditor.Classes
{
    public static class MyException
    {
        public static void WriteException(Exception exception)
        {
            ErrorLogger.Log(exception);
        }
    }
}
