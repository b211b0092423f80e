using System;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using DocumentFormat.OpenXml.Packaging;

namespace DocumenterDocx
{
    public class TocInserter
    {
        public static XNamespace WordNamespace =
            "http://schemas.openxmlformats.org/wordprocessingml/2006/main";

        public static XName font = WordNamespace + "ascii";
        public static XName style = WordNamespace + "style";
        public static XName styleId = WordNamespace + "styleId";
        public static XName name = WordNamespace + "name";
        public static XName updateFields = WordNamespace + "updateFields";
        public static XName val = WordNamespace + "val";
        public static XName type = WordNamespace + "type";
        public static XName customStyle = WordNamespace + "customStyle";
        public static XName ParagraphElement = WordNamespace + "p";

        //Create a blank Table of Contents for the word document, which will be auto updated when opened next.
        public static void InsertToc(WordprocessingDocument doc, XElement firstParagraph)
        {
            // Place this form field in first paragraph in body (needs to
            //   be wrapped in a run).
            string sdt = @"<w:p xmlns:w='" + WordNamespace + @"'><w:r><w:fldChar w:fldCharType='begin' w:dirty='true' /></w:r><w:r><w:instrText xml:space='preserve'> TOC \o \h \z \u </w:instrText></w:r><w:r><w:fldChar w:fldCharType='separate' /></w:r><w:r><w:fldChar w:fldCharType='end' /></w:r></w:p>";

            // The explicit w namespace makes the new paragraph match the document's own w:p
            // elements.
            XElement sdt2 = XElement.Parse(sdt);

            MainDocumentPart mainDocumentPart = doc.MainDocumentPart;
            // firstParagraph must come from the main part's cached tree, otherwise this save
            // writes the tree without the new paragraph.
            firstParagraph.AddBeforeSelf(sdt2);
            PutXDocument(mainDocumentPart);

            // Get settings part.
            var settingsPart = doc.MainDocumentPart.DocumentSettingsPart;
            var xSettings = GetXDocument(settingsPart);
            // A w:updateFields value of true makes Word refresh fields, such as a table of
            // contents, when the file is next opened.
            var xUpdateFields = xSettings.Descendants(updateFields).FirstOrDefault();
            if (xUpdateFields != null)
            {
                // The file already contained an updateFields element.  Update the value.
                xUpdateFields.Attribute(val).Value = "true";
            }
            else
            {
                // The file does not already contain an updateFields element.  Create one so to cause
                // Word to update when first opened.
                xUpdateFields = new XElement(
                    updateFields,
                    new XAttribute(val, "true"));
                xSettings.Root.Add(xUpdateFields);
            }
            PutXDocument(settingsPart);
        }

        //Gets a XDocument element from an Open XML Package.
        public static XDocument GetXDocument(OpenXmlPart part)
        {
            // The parsed tree is cached on the part, so later calls return the same object and
            // edits to it persist until saved.
            XDocument xdoc = part.Annotation<XDocument>();

            if (xdoc == null)
            {
                using (Stream str = part.GetStream())
                {
                    using (XmlReader xr = XmlReader.Create(str))
                    {
                        xdoc = XDocument.Load(xr);
                        part.AddAnnotation(xdoc);
                    }
                }
            }
            return xdoc;
        }

        //Take an XElement within an Open XML Package part, and save the element in the storage.
        public static void PutXDocument(OpenXmlPart part)
        {
            XDocument xdoc = GetXDocument(part);
            if (xdoc != null)
            {
                // FileMode.Create truncates the part first, so no tail of longer old content
                // survives after the new XML.
                using (Stream partstream = part.GetStream(FileMode.Create, FileAccess.Write))
                {
                    using (XmlWriter partxml = XmlWriter.Create(partstream))
                    {
                        xdoc.Save(partxml);
                    }
                }
            }
        }
    }
}
