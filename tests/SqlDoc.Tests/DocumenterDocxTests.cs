using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Validation;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumenterDocx;
using ErrorLibrary;
using SqlDocQueries;
using Xunit;

namespace SqlDoc.Tests
{
    public class DocumenterDocxTests
    {
        [Fact]
        public void BuildersMakeTableHeadingsAndSectionThatReopen()
        {
            MemoryStream stream = new MemoryStream();
            using (WordprocessingDocument document = WordprocessingDocument.Create(stream, WordprocessingDocumentType.Document))
            {
                MainDocumentPart mainPart = document.AddMainDocumentPart();
                new Document(new Body()).Save(mainPart);
                Body body = mainPart.Document.Body;
                foreach (Paragraph heading in new[] { DocumentTag.CreateH1(), DocumentTag.CreateH2(), DocumentTag.CreateH3(), DocumentTag.CreateH4(), DocumentTag.CreateH5(), DocumentTag.CreateH6() })
                {
                    heading.Append(new Run(new Text("Heading")));
                    body.Append(heading);
                }
                Table table = DocumentTag.CreateTable(3);
                for (int r = 0; r < 3; r++)
                {
                    TableRow row = DocumentTag.CreateTR(table);
                    for (int c = 0; c < 4; c++)
                    {
                        DocumentTag.CreateTD(row).Append(new Paragraph(new Run(new Text(r + "." + c))));
                    }
                }
                body.Append(table, new Paragraph(), DocumentTag.GenerateSectionProperties());
                mainPart.Document.Save();
            }

            using (WordprocessingDocument reopened = WordprocessingDocument.Open(new MemoryStream(stream.ToArray()), false))
            {
                Body body = reopened.MainDocumentPart.Document.Body;
                Table table = body.Elements<Table>().Single();
                Assert.Equal(new[] { 4, 4, 4 }, table.Elements<TableRow>().Select(row => row.Elements<TableCell>().Count()));
                Assert.Equal(new[] { "WW-Heading1", "WW-Heading2", "WW-Heading3", "WW-Heading3", "WW-Heading3", "WW-Heading3" },
                    body.Elements<Paragraph>().Take(6).Select(p => p.ParagraphProperties.ParagraphStyleId.Val.Value));
                Assert.Equal(12240U, body.Elements<SectionProperties>().Single().GetFirstChild<PageSize>().Width.Value);
                Assert.Empty(new OpenXmlValidator().Validate(reopened));
            }
        }

        [Fact]
        public void ConversionOfDocumenterHtmlOutputStopsAtHiddenStringsAndWritesNoFile()
        {
            DirectoryInfo directory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sqldoc-docx-" + Guid.NewGuid().ToString("N")));
            try
            {
                QueryList queries = new QueryList();
                new DocumenterHtml.DocumenterHtml().Document(directory, new List<string>(), "10.0.1600.22", ref queries, "127.0.0.1,14330", false);
                Assert.True(File.Exists(Path.Combine(directory.FullName, "Index.xml")));
                string outputFile = Path.Combine(directory.FullName, "Documentation.docx");
                long logLength = File.Exists(ErrorLogger.LogFilePath) ? new FileInfo(ErrorLogger.LogFilePath).Length : 0;

                new DocumenterDocx.DocumenterDocx(outputFile, directory, false, true).Document();

                Assert.Empty(directory.GetFiles("*.docx"));
                string log;
                using (FileStream logStream = File.OpenRead(ErrorLogger.LogFilePath))
                {
                    logStream.Position = logLength;
                    log = new StreamReader(logStream).ReadToEnd();
                }
                Assert.Contains("Creating the Word document failed", log);
                Assert.Contains("StringResolver.ResolveString", log);
            }
            finally
            {
                directory.Delete(true);
            }
        }
    }
}
