using System;

namespace ErrorLibrary
{
    // The other names under which the parts report an exception; each writes it to the one log.

    public static class ErrorHandler
    {
        public static void HandleException(Exception exception)
        {
            ErrorLogger.Log(exception);
        }
    }

    public static class ExceptionHandling
    {
        public static void HandleException(Exception exception)
        {
            ErrorLogger.Log(exception);
        }
    }

    public static class Error
    {
        public static void Log(Exception exception)
        {
            ErrorLogger.Log(exception);
        }
    }
}
