/*
 * Builds a Word document from the HTML pages listed in an Index.xml file in a temporary directory.
 * Document picks an unused output name, assembles the package in memory page by page through a
 * Converter, and writes it to disk. It can then reopen the file to insert a table of contents.
 * Errors from the converter, the HTML documenter and the query executor are gathered and logged
 * once at the end. The properties hold the settings and the shared error flag that Document reads
 * and updates.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using DocumentFormat.OpenXml;
using System.IO;
using System.Diagnostics;

namespace DocumenterDocx
{
    using System.Diagnostics.CodeAnalysis;

    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Wordprocessing;

    using global::DocumenterDocx.Properties;

    using DocumenterHtml;

    using ErrorLibrary;

    using SqlDocQueries;
    using SqlDocQueries.Query.Executors;

    /// <summary>
    ///     Inserts all pages listed in the HTML documenter's Index.xml into a *.docx file.
    /// </summary>
    public class DocumenterDocx
    {
        /// <summary>
        /// Determines whether or not to generate a table of content.
        /// </summary>
        bool _generateToc;

        /// <summary>
        /// Determines wheter or not to open the file when done converting.
        /// </summary>
        bool _startFile;

        /// <summary>
        /// The path/name of the output file.
        /// </summary>
        string _fileName;

        /// <summary>
        /// Becomes true when the converter reports errors while any page is processed.
        /// </summary>
        bool _hasErrors;

        /// <summary>
        /// The directory holding the generated html files and their Index.xml.
        /// </summary>
        DirectoryInfo _tempDirectory;

        /// <summary>
        /// Only stores the settings; nothing is read or created until Document is called.
        /// </summary>
        public DocumenterDocx(string fileName, DirectoryInfo directoryInfoTemp, bool startFile, bool generateToc)
        {
            FileName = fileName;
            StartFile = startFile;
            GenerateToc = generateToc;
            TempDirectory = directoryInfoTemp;
        }


        public bool GenerateToc
        {
            get
            {
                return _generateToc;
            }

            set
            {
                _generateToc = value;
            }
        }

        public bool StartFile
        {
            get
            {
                return _startFile;
            }

            set
            {
                _startFile = value;
            }
        }

        public string FileName
        {
            get
            {
                return _fileName;
            }

            set
            {
                _fileName = value;
            }
        }

        /// <summary>
        /// <para>Determins whether or not there were any known problems during the documenting process.</para>
        /// <para>If true, then errors have been sent, and shouldn't be re-sent by the surrounding program.</para>
        /// </summary>
        public bool HasErrors
        {
            get
            {
                return _hasErrors;
            }

            set
            {
                _hasErrors = value;
            }
        }

        public DirectoryInfo TempDirectory
        {
            get
            {
                return _tempDirectory;
            }

            set
            {
                _tempDirectory = value;
            }
        }


        /// <summary>
        /// Runs the whole conversion. Every exception is caught at the end, so callers learn of
        /// failures only through the error logger, not by a thrown exception.
        /// </summary>
        public void Document()
        {
            try
            {
                // Avoids overwriting an existing file by appending " - n.docx". Each pass takes
                // its base name from the previous candidate. Example: if Report.docx and Report -
                // 1.docx both exist, the tries are "Report - 1.docx" and then "Report - 1 -
                // 2.docx".
                if (File.Exists(FileName))
                {
                    string pathWithoutFile = Path.GetDirectoryName(FileName);
                    int id = 1;
                    while (true)
                    {
                        string file = Path.GetFileName(FileName);
                        string name = Path.GetFileNameWithoutExtension(file);
                        // ReSharper disable once LocalizableElement
                        string postFilouNameWithoutExtension = string.Concat(name, " - ", id, ".docx");
                        FileName = Path.Combine(pathWithoutFile, postFilouNameWithoutExtension);
                        if (!File.Exists(FileName))
                        {
                            break;
                        }

                        id++;
                    }
                }

                // The package is built in a MemoryStream and copied to disk only after the
                // WordprocessingDocument is disposed, so that its parts are flushed into the
                // stream first.
                using (MemoryStream memoryStream = new MemoryStream())
                {
                    using (WordprocessingDocument wordDocument = WordprocessingDocument.Create(memoryStream, WordprocessingDocumentType.Document))
                    {
                        MainDocumentPart mainPart = wordDocument.MainDocumentPart;

                        // A freshly created package has no main part, so one is added with an
                        // empty Document and Body for the pages to be appended to.
                        if (mainPart == null)
                        {
                            mainPart = wordDocument.AddMainDocumentPart();

                            new Document(new Body()).Save(mainPart);
                        }

                        Converter converter = new Converter(wordDocument);
                        // The temporary directory path and Constants.API are joined directly, with
                        // no separator added.
                        converter.BaseImageUri = new Uri(TempDirectory.FullName + Constants.API);

                        Body body = mainPart.Document.Body;

                        MenuParser hashesAndFilesParser = new MenuParser();
                        hashesAndFilesParser.BasePath = TempDirectory.FullName;
                        hashesAndFilesParser.MenuFilePath = Path.Combine(TempDirectory.FullName, "Index.xml");
                        MenuParser hashesAndFiles = hashesAndFilesParser;

                        hashesAndFiles.Parse();
                        converter.HashesAndFiles = hashesAndFiles.GetHashesAndFiles();

                        string filename = string.Empty;
                        string html = string.Empty;

                        // ElementAt on Keys and Values at the same index pairs each hash with its
                        // file. The first and last flags depend on an entry's position in this
                        // map, not on which files are actually appended.
                        for (int i = 0; i < converter.HashesAndFiles.Count; i++)
                        {
                            try
                            {
                                var hash = converter.HashesAndFiles.Keys.ElementAt(i);
                                filename = converter.HashesAndFiles.Values.ElementAt(i).Replace('/', '\\');

                                // Entries whose path contains Constants.API are not added as
                                // pages.
                                if (filename.Contains(Constants.API))
                                {
                                    continue;
                                }

                                var file = Path.Combine(hashesAndFiles.BasePath, filename);

                                if (File.Exists(file))
                                {
                                    // Pages are read as UTF-16 text (Encoding.Unicode).
                                    using (StreamReader sr = new StreamReader(Path.Combine(hashesAndFiles.BasePath, filename), Encoding.Unicode))
                                    {
                                        IList<OpenXmlCompositeElement> content = null;

                                        html = sr.ReadToEnd();


                                        bool addPageBreak = true;

                                        // The three checks choose the Parse flags. With a single
                                        // entry, index 0 is both first and last: it is parsed
                                        // twice, the second result replaces the first, and no page
                                        // break is added.
                                        if (i == 0)
                                        {
                                            content = converter.Parse(html, true, false, filename);
                                        }

                                        if (i + 1 == converter.HashesAndFiles.Count)
                                        {
                                            content = converter.Parse(html, false, true, filename);
                                            addPageBreak = false;
                                        }

                                        if (i != 0 && i + 1 < converter.HashesAndFiles.Count)
                                        {
                                            content = converter.Parse(html, false, false, filename);
                                        }

                                        if (content != null)
                                        {
                                            // Each page is wrapped in a bookmark named after its
                                            // hash. The start and end share the loop index as
                                            // their Id, which is how Word pairs them.
                                            BookmarkStart bms = new BookmarkStart()
                                                                    {
                                                                        Name = hash,
                                                                        Id = i.ToString()
                                                                    };

                                            body.Append(bms);

                                            foreach (var tb in content)
                                            {
                                                body.Append(tb);
                                            }

                                            BookmarkEnd bme = new BookmarkEnd() { Id = i.ToString() };

                                            body.Append(bme);

                                            if (addPageBreak)
                                            {
                                                // Pages are separated by page breaks, except after
                                                // the last entry.
                                                body.Append(new Paragraph(new Run(new Break() { Type = BreakValues.Page })));
                                            }
                                        }
                                    }
                                }
                            }
                            finally
                            {
                                // Runs even when the entry is skipped or parsing throws, so
                                // converter errors always reach this object's HasErrors.
                                if (converter.HasErrors)
                                {
                                    this.HasErrors = true;
                                }
                            }
                        }

                        mainPart.Document.Save();
                    }

                    // Written only after the document's using block has ended, so the stream holds
                    // the complete package.
                    File.WriteAllBytes(FileName, memoryStream.ToArray());
                }

                if (GenerateToc)
                {
                    // The table of contents is added in a second pass, by reopening the saved file
                    // for editing.
                    using (WordprocessingDocument wordDocument = WordprocessingDocument.Open(FileName, true))
                    {
                        MainDocumentPart mainPart = wordDocument.MainDocumentPart;

                        XDocument xTocDoc = TocInserter.GetXDocument(mainPart);

                        // Takes the first paragraph element of the main part, or null if there is
                        // none, and passes it as the position for InsertToc.
                        XElement tocParagraph = xTocDoc.Descendants(TocInserter.ParagraphElement).FirstOrDefault();

                        TocInserter.InsertToc(wordDocument, tocParagraph);
                    }
                }

                // Errors from all three components lead to a single log submission with no
                // exception attached.
                if (HasErrors || DocumenterHtml.HasErrors || QueryExecutor.HasErrors)
                {
                    ErrorLogger.LogAndSendFile(null);
                }

                if (StartFile)
                {
                    // Opens the file under its final name, which may carry the numeric suffix
                    // chosen above.
                    Process.Start(FileName);
                }
            }
            catch (Exception ex)
            {
                // Any failure in the steps above, including file access and TOC insertion, is
                // wrapped in a SqlDocException and sent through the error logger.
                ErrorLogger.LogAndSendFile(new SqlDocException(Exceptions.DocumenterDocx_DocumenterDocx_Failed, Resources.DocumenterDocx_DocumenterDocx_NetDTSTasks, ex));
            }
        }



    }
}
