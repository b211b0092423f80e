using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using System.IO;
using System.Security.Cryptography;

namespace DocumenterDocx
{
    /// <summary>
    /// Index keys are MD5 hashes of menu paths, so the same path always gives the same key and can
    /// name extracted files.
    /// </summary>
    public class MenuParser
    {
        // Path of the menu file.
        private string _menuFilePath;

        // Hash, File Path
        private Dictionary<String, String> _filesInMenu = new Dictionary<String, String>();

        // Execution Base Path
        private string _basePath;

        // the constructor
        public MenuParser() { }

        // MD5 Hashing engine used to create hash names for the files in the menu.
        public static MD5 md5 = MD5.Create();

        // Setup the Menu File
        public string MenuFilePath
        {
            get { return _menuFilePath; }
            set { _menuFilePath = value; }
        }

        public string BasePath
        {
            get { return _basePath; }
            set { _basePath = value; }
        }

        // Returns the Menu and Valid Filing list as a dictionary 
        public Dictionary<String, String> GetHashesAndFiles()
        {
            // This is the live dictionary, not a copy; it stays empty until Parse runs and grows
            // on each later call.
            return _filesInMenu;
        }

        // Reads the menu file and builds the index of hashed names and file paths
        // for the pages listed in it.
        public void Parse()
        {
            // Confirm Content
            if (!System.IO.File.Exists(MenuFilePath))
            {
                // No Content to Parse - No Documentation to Compile.
                throw new ApplicationException("Cannot find the menu file to link the contents together into a document.");
            }

            // Load the Menu Document Provided.
            XmlReaderSettings settings = new XmlReaderSettings();
            // DTDs are parsed rather than rejected, but with no resolver no external DTD or entity
            // files are fetched.
            settings.DtdProcessing = DtdProcessing.Parse;
            settings.XmlResolver = null;
            XDocument menu;
            using (XmlReader reader = XmlReader.Create(MenuFilePath, settings))
            {
                menu = XDocument.Load(reader);
            }

            // Find the Container
            var items = from c in menu.Descendants(menu.Root.Name.Namespace + "Item")
                        select c;

            // build the index that contains the hash and the original filename
            foreach (XElement y in items)
            {
                // Get the file path
                XAttribute filepath = y.Attribute("RelativePath");

                // Only track pages
                if (filepath != null)
                {
                    // Create a Document Link to the Content
                    string hash = GetMd5Hash(filepath.Value.Replace('\\', '/'));

                    // Only put file under the hash once, if it already exists, keep moving.
                    if (_filesInMenu.ContainsKey(hash) == false)
                    {
                        // Slashes are normalised before hashing and storing, so a\b and a/b share
                        // one key; only the first entry for a key is kept.
                        _filesInMenu.Add(hash, filepath.Value.Replace('\\', '/'));
                    }

                    // could be a collision, however important during development to
                    // not bomb the entire thing if there's an XML problem in there.
                }
            }
        } //end parse


        // https://msdn.microsoft.com/en-us/library/system.security.cryptography.md5(v=vs.110).aspx
        // Documentation on a MD5 hash to create unique file names for the extracted files.
        public static string GetMd5Hash(string input)
        {

            // Convert the input string to a byte array and compute the hash. 
            byte[] data = md5.ComputeHash(Encoding.UTF8.GetBytes(input));

            // Create a new Stringbuilder to collect the bytes 
            // and create a string.
            StringBuilder sBuilder = new StringBuilder();

            // Loop through each byte of the hashed data  
            // and format each one as a hexadecimal string. 
            for (int i = 0; i < data.Length; i++)
            {
                // Lowercase two-digit hex per byte: byte 10 becomes 0a, so the 16-byte digest
                // always gives a 32-character name.
                sBuilder.Append(data[i].ToString("x2"));
            }

            // Return the hexadecimal string. 
            return sBuilder.ToString();
        }

    }

}
