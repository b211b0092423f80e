using System;
using System.Windows.Forms;

//! SqlDocDevConsole main program class.
static class Program
{
    /// <summary>
    /// Главная точка входа для приложения.
    /// </summary>
    [STAThread]
    static void Main(string[] args)
	{
		// All work is passed to Program2.Main with the arguments unchanged.
		Program2.Main(args);
	}
}
