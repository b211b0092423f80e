using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ObjectSelectorComponent;
using Xunit;

namespace SqlDoc.Tests
{
    /// <summary>
    /// The program's start ends at its licence gate, which the stand-in licence runtime always
    /// refuses; these tests begin behind it, as the gate would hand on.
    /// </summary>
    [Collection("Server")]
    public class ProgramTests
    {
        internal static string RunCommandLine(params string[] args)
        {
            MethodInfo cli = typeof(MainForm).Assembly.GetType("Program2").GetMethod("RunProgramCli", BindingFlags.NonPublic | BindingFlags.Static);
            TextWriter console = Console.Out;
            StringWriter output = new StringWriter();
            Console.SetOut(output);
            try
            {
                cli.Invoke(null, new object[] { args });
            }
            finally
            {
                Console.SetOut(console);
            }
            return output.ToString();
        }

        private static string SaveSampleProject()
        {
            string project = Path.GetTempFileName();
            SelectorTests.TickTwoSampleTables(SelectorTests.OpenTree(null));
            ObjectSelectorStorage.Instance.SaveProject(project);
            return project;
        }

        [Fact]
        public void MainWindowOpensAndLoadsItsQueryDefinitions()
        {
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            using (MainForm form = new MainForm("SqlDoc"))
            {
                form.Show();
                Application.DoEvents();

                Assert.Contains("Tables_Documentation", form.Queries.QueryDictionary.Keys);
                Assert.Contains("ServerProperties_Main", form.Queries.QueryDictionary.Keys);
            }
        }

        [Fact]
        public void CommandLineWritesTheDocumentationOfASavedProject()
        {
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            string project = SaveSampleProject();
            string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

            string output = RunCommandLine("--input-project=" + project, "--output-path=" + folder, "--auth-mode=sql", "--user=sqldoc", "--password=sqldoc");

            Assert.Contains("done", output);
            Assert.Contains(Directory.GetFiles(folder, "*", SearchOption.AllDirectories), page => File.ReadAllText(page).Contains("Customers"));
        }

        [Fact]
        public void InvalidAuthenticationModeOrDocumentationTypePrintsItsMessageAndKeepsTheEarlierOutput()
        {
            string project = SaveSampleProject();
            string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
            string earlier = Path.Combine(folder, "earlier.html");
            File.WriteAllText(earlier, "earlier");

            Assert.Contains("Invalid authentication mode", RunCommandLine("--input-project=" + project, "--output-path=" + folder, "--auth-mode=kerberos"));
            Assert.Contains("Invalid documentation type", RunCommandLine("--input-project=" + project, "--output-path=" + folder, "--auth-mode=sql", "--user=sqldoc", "--password=sqldoc", "--doc-type=pdf"));
            Assert.Equal(new[] { earlier }, Directory.GetFileSystemEntries(folder));
        }
    }
}
