/*
 * Builds database documentation from the command line. Generate loads a project file into a shared
 * object-selector storage, checks the authentication and documentation options, fills the shared
 * connection information, then parses and runs the queries. WriteDocumentation then writes HTML
 * output into a folder: the output folder itself for "none", or a random temp folder for "chm" and
 * "docx". DocumentationToChm or DocumentationToDocx then packs that temp folder into one file in
 * the output folder. State passes through static singletons (projectStorage,
 * SqlConnectionInformation.Instance, SqlHelper.ConnectionPropertiesElement, Settings.Default), so
 * the project must be loaded before its objects or query ids are read.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Windows.Forms;

using SqlDoc.Properties;
using SqlTools;
using SqlDocQueries;
using DocumenterTypes;
using SqlDocQueries.Query.Parsers;
using SqlDocQueries.Query.Executors;
using NDesk.Options;
using ObjectSelectorComponent;
using DocumenterHtml;
using DocumenterChm;
using DocumenterDocx;
using System.Security;
using SqlDocQueries.Query;

public sealed class SqlDocBuilder
{
    /// <summary>
    /// Generate loads the project into this one storage and later reads the query ids from it, so
    /// both calls see the same project.
    /// </summary>
    static IObjectSelectorStorage projectStorage = ObjectSelectorStorage.Instance;

    /// <summary>
    /// authMode is "windows" (used when blank) or "sql", with any casing. doc is blank, "none",
    /// "chm" or "docx", compared case-sensitively. zip is the package base name and is required for
    /// chm and docx. Each failed check prints one line and returns without throwing.
    /// </summary>
    public static void Generate(string filePath, string authMode, string usr, string psw, string doc, string outputFolder, string zip)
    {

        FileInfo file = new FileInfo(filePath);
        // The returned database name is used later to resolve the server instance.
        string databaseName = projectStorage.LoadProjectConsole(file.FullName);

        // Stopping here leaves the output folder untouched when the project holds no objects.
        if (!projectStorage.HasObjectsNoSave())
        {
            System.Console.WriteLine("File does not have studied objects");
            return;
        }

        if (string.IsNullOrEmpty(outputFolder))
        {
            // Default output is "SqlDoc\ConsoleOutput" under the user's Personal (Documents)
            // folder.
            outputFolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), @"SqlDoc\ConsoleOutput");
        }



        DirectoryInfo outputDirInf = new DirectoryInfo(outputFolder);

        // Staging folder for HTML that is later packed into chm or docx; only its path is built
        // here.
        string tempPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName());
        DirectoryInfo tempDir = new DirectoryInfo(tempPath);


        // Each run starts from fresh connection properties.
        SqlHelper.ConnectionPropertiesElement = new ConnectionProperties();


        if (string.IsNullOrWhiteSpace(authMode))
            authMode = "windows";
        // Lowercasing means "SQL" is accepted, but doc is not lowercased, so "CHM" is rejected at
        // the documentation type check.
        authMode = authMode.ToLower();

        switch (authMode)
        {
            case "windows": SqlConnectionInformation.Instance.AuthenticationMode = SqlAuthentication.Windows; break;
            case "sql": SqlConnectionInformation.Instance.AuthenticationMode = SqlAuthentication.Sql; break;
            default: System.Console.WriteLine("Invalid authentication mode"); return;
        }

        // Credentials are set only for SQL authentication; Windows mode needs no user or password.
        if (string.Equals(authMode, "sql"))
        {
            if (string.IsNullOrWhiteSpace(usr))
            {
                System.Console.WriteLine("Empty username for SQL authentication");
                return;
            }
            if (string.IsNullOrWhiteSpace(psw))
            {
                System.Console.WriteLine("Empty password for SQL authentication");
                return;
            }
            SqlTools.SqlConnectionInformation.Instance.Credentials
                = new SqlTools.SqlCredentials() { UserName = usr, Password = psw };
        }

        // This check runs before the output folder is emptied, so a bad type leaves existing
        // output in place.
        if (!string.IsNullOrWhiteSpace(doc) && doc != "none" && doc != "chm" && doc != "docx")
        {
            System.Console.WriteLine("Invalid documentation type");
            return;
        }

        // The folder is emptied once the authentication settings and documentation type are known to be valid.
        if (!Extensions.IsEmpty(outputDirInf))
        {
            try
            {
                Extensions.DeleteContents(outputDirInf);
            }
            catch (Exception e)
            {
                // A failed delete is reported in a dialog, not on the console, and stops the run.
                MessageBox.Show(e.Message, "SqlDocDevConsole", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
        }

        // The connection information is filled in before any query runs.
        SqlConnectionInformation.Instance.ServerInstance = SqlHelper.GetServerInstanceByName(databaseName);
        SqlConnectionInformation.Instance.ServerVersion = SqlHelper.GetServerVersion();


        QueryList queries = null;
        queries = SqlDocQueries.Query.Parsers.QueryParser.ProceedAllQueries();

        // A null list is the parse-failure signal.
        if (queries == null)
        {
            System.Console.WriteLine("Query parsing error");
            return;
        };

        Dictionary<string, List<string>> ids = projectStorage.GetQueriesToExecute(true);
        // The same QueryList is passed to WriteDocumentation afterwards.
        QueryExecutor.ExecuteAllQueries(queries, Settings.Default.MasterDbName, ids);
        if (string.IsNullOrWhiteSpace(doc))
            doc = "none";

        switch (doc)
        {
            case "none": WriteDocumentation(queries, ids, outputDirInf); break;
            case "chm":
                // The zip name is checked only after the output folder was emptied and the queries
                // were run. A missing name therefore still costs that work.
                if (string.IsNullOrWhiteSpace(zip))
                {
                    System.Console.WriteLine("zip file name has not been passed");
                    return; 
                }
                // The HTML goes to the temp folder; only the packed file lands in the output
                // folder.
                WriteDocumentation(queries, ids, tempDir);
                DocumentationToChm(tempDir, outputDirInf, zip);
                break;
            case "docx":
                if (string.IsNullOrWhiteSpace(zip))
                {
                    System.Console.WriteLine("zip file name has not been passed"); return; ;
                }
                WriteDocumentation(queries, ids, tempDir);
                DocumentationToDocx(tempDir, outputDirInf, zip);
                break;
            default: System.Console.WriteLine("Invalid documentation type"); return;
        }
        System.Console.WriteLine("done");
    }

    /// <summary>
    /// The theme is copied first, then the HTML documenter writes into the same folder. Keys drop
    /// the master entry: ids keys {"SqlDocMaster","Sales"} give ["Sales"].
    /// </summary>
    static void WriteDocumentation(QueryList queries, Dictionary<string, List<string>> ids, DirectoryInfo folder)
    {
        DocumenterHtml.DocumenterHtml h = new DocumenterHtml.DocumenterHtml();
        DirectoryInfo themeFolder = new DirectoryInfo(Settings.Default.ThemeFolder);

        Extensions.CopyDirectory(themeFolder, folder);
        string serverVersion = SqlHelper.GetServerVersionFull();

        // The server-objects entry is excluded from the documented keys.
        var keys = ids.Keys.Where(x => x != Settings.Default.MasterDbName).ToList();

        QueryList documentedQueries = queries;
        // documentedQueries is a local passed by ref, so anything the documenter assigns to it is
        // dropped when this method returns.
        h.Document(folder, keys, serverVersion, ref documentedQueries
            , SqlConnectionInformation.Instance.ServerInstance.ToString(), true);
      
    }

    static void DocumentationToChm(DirectoryInfo mainFolder, DirectoryInfo chmFolder, string zipName)
    {
        DirectoryInfo themeFolder = new DirectoryInfo(Settings.Default.ThemeFolder);

        // The theme is copied again into the staging folder, which already holds the HTML.
        Extensions.CopyDirectory(themeFolder, mainFolder);

        string execLocation = Path.GetDirectoryName(Application.ExecutablePath);

        // GetDirectoryName returns null for a root path; the two files are then copied from the
        // theme folder instead.
        if (execLocation!=null)
            themeFolder = new DirectoryInfo(Path.GetDirectoryName(Application.ExecutablePath));

        Extensions.CopyNamedFile(themeFolder, mainFolder, "license.rtf");
        Extensions.CopyNamedFile(themeFolder, mainFolder, "SqlDoc.chm");

        if (!chmFolder.Exists)
        {
            chmFolder.Create();
        }
        // The file is named zipName plus ".dochhc": "report" becomes "report.dochhc" in the output
        // folder.
        FileInfo zipFile = new FileInfo(Path.Combine(chmFolder.FullName, zipName + ".dochhc"));

        FileInfo licenseFile = new FileInfo(Path.Combine(mainFolder.FullName, "license.rtf"));
        FileInfo chmSample = new FileInfo(Path.Combine(mainFolder.FullName, "SqlDoc.chm"));

        DocumenterChm.DocumenterChm doc = new DocumenterChm.DocumenterChm();

        doc.Document(mainFolder, zipFile, licenseFile, chmSample, @"SqlDoc\ConsoleOutput");
    }

    static void DocumentationToDocx(DirectoryInfo mainFolder, DirectoryInfo docxFolder, string zipName)
    {
        DirectoryInfo themeFolder = new DirectoryInfo(Settings.Default.ThemeFolder);
        Extensions.CopyDirectory(themeFolder, mainFolder);

        if (!docxFolder.Exists)
        {
            docxFolder.Create();
        }
        // "report" becomes "report.dochdx" in the output folder.
        FileInfo zipFile = new FileInfo(Path.Combine(docxFolder.FullName, zipName + ".dochdx"));

        DocumenterDocx.DocumenterDocx docx = new DocumenterDocx.DocumenterDocx(zipFile.FullName, mainFolder, false, true);
        
        docx.Document();
        
    }
}
