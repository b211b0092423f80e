using System;
using System.Collections.Generic;
using System.IO;
using ErrorLibrary;
using System.Xml.Schema;
using System.Xml.Linq;
using System.Xml;

namespace SqlDocQueries
{
    public class QueryValidator
    {
        #region Class Variables

        private List<string> m_errors = new List<string>();
        private bool m_hasErrors = false;
        private string m_xmlFilename;
        private string m_xsdFilename; 

        #endregion

        #region Properties

        public List<string> Errors
        {
            get { return m_errors; }
            set { m_errors = value; }
        }

        public bool HasErrors
        {
            get { return m_hasErrors; }
            set { m_hasErrors = value; }
        }

        public string XmlFilename
        {
            get { return m_xmlFilename; }
            set { m_xmlFilename = value; }
        }

        public string XsdFilename
        {
            get { return m_xsdFilename; }
            set { m_xsdFilename = value; }
        } 

        #endregion

        //Validate the instance XmlFilename against the instance XsdFilename
        private bool Validate()
        {
            XDocument doc;
            XmlReaderSettings settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null };
            using (XmlReader reader = XmlReader.Create(XmlFilename, settings))
            {
                doc = XDocument.Load(reader);
            }
            doc = XmlEncryption.DecryptXml(doc, StringResolver.ResolveString(1460465072));

            XmlSchemaSet schemaSet = new XmlSchemaSet();
            schemaSet.Add(string.Empty, XsdFilename);

            //Handler to trigger validation errors
            ValidationEventHandler handler = new ValidationEventHandler(OnValidationErrorEncountered);

            //Validate the doc and process the validation errors
            doc.Validate(schemaSet, handler);

            if (m_hasErrors)
                return false;

            return true;
        }

        //Event for adding validation errors.
        private void OnValidationErrorEncountered(object sender, ValidationEventArgs e)
        {
            m_hasErrors = true;
            Errors.Add(e.Message);
        }

        //Validates all xml files in the given xmlDirectory given the corresponding xsd files
        //in the xsdDirectory
        public static List<string> ValidateAllXmlFiles(DirectoryInfo xmlDirectory, DirectoryInfo xsdDirectory)
        {
            try
            {
                //Create a dictionary to map xml filenames to corresponding schema
                Dictionary<string, string> xmlToSchemaMap = new Dictionary<string, string>();

                //Map each xml filename to a corresponding schema
                foreach (FileInfo fi in xmlDirectory.GetFiles())
                {
                    string xsdFilename = Path.ChangeExtension(fi.Name, ".xsd");
                    xmlToSchemaMap.Add(fi.FullName, Path.Combine(xsdDirectory.FullName, xsdFilename));
                }

                //Will hold any errors encountered
                List<string> allErrors = new List<string>();

                //Iterate over the xml files, validating against the corresponding xsd file
                foreach (string xmlFilename in xmlToSchemaMap.Keys)
                {
                    //First check to make sure the schema exists
                    if (!File.Exists(xmlToSchemaMap[xmlFilename]))
                    {
                        allErrors.Add(string.Format("There is no corresponding schema for xml file {0}", xmlFilename));
                    }
                    else
                    {
                        QueryValidator validator = new QueryValidator()
                        {
                            XmlFilename = xmlFilename,
                            XsdFilename = xmlToSchemaMap[xmlFilename]
                        };
                        validator.Validate();

                        if (validator.HasErrors)
                        {
                            allErrors.AddRange(validator.Errors);
                        }
                    }
                }

                //Send back all the errors (will be null if none were found)
                return allErrors.Count == 0 ? null : allErrors;
            }
            catch (Exception ex)
            {
                var list = new List<string>();
                list.Add(ex.Message);
                return list;
            }
        }
    }
}
