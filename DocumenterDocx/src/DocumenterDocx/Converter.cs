/*
 * Converts HTML-like markup, read line by line through MarkupLineReader, into OpenXML blocks for a
 * Word document. The public Parse sets up per-call state and then drives the private recursive
 * Parse, which hands each tag line to a handler from a case-insensitive table and turns text lines
 * into runs. Text and inline elements gather in a pending list until a block handler (paragraph,
 * heading, div, span, list item, table cell) wraps them and adds the block to the output list
 * returned to the caller. A table field switches handlers into table mode, where cells take
 * pending content instead of top-level paragraphs. Handler failures are logged and recorded in
 * HasErrors rather than rethrown, and link targets are resolved against the current file and
 * checked by MD5 hash in HashesAndFiles.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml;
using System.IO;
using ErrorLibrary;
using DocumenterDocx.Properties;

namespace DocumenterDocx
{
    /// <summary>
    /// An instance can serve several Parse calls for one document: Parse resets the per-file lists,
    /// while the image cache and HasErrors carry over between calls.
    /// </summary>
    public class Converter
    {
        /// <summary>
        /// Relative path of the file being parsed; links inside it are resolved against this path
        /// by ReplacePath.
        /// </summary>
        private string currentFile = string.Empty;
        private WordprocessingDocument document = null;
        private Dictionary<string, Action<MarkupLineReader>> actions = null;
        /// <summary>
        /// Output blocks (paragraphs and tables) for the current Parse call, in the order they are
        /// added.
        /// </summary>
        private IList<OpenXmlCompositeElement> listsOpenXmlElements = null;
        /// <summary>
        /// Helper bound to the document, recreated on each Parse call; it creates the start and end
        /// parts and the image parts.
        /// </summary>
        private DocumentTag documentTag = null;
        /// <summary>
        /// Non-null only while a table tag is being parsed; p, br, hr, th, font and body then leave
        /// pending content for the current cell instead of emitting paragraphs.
        /// </summary>
        private Table table = null;
        /// <summary>
        /// Row created by the latest tr tag; cell handlers append their cells to it.
        /// </summary>
        private TableRow row = null;
        /// <summary>
        /// Pending inline elements (text runs, images, hyperlinks) waiting for a block handler to
        /// wrap them; handlers clear it after wrapping.
        /// </summary>
        private List<OpenXmlElement> listOpenXmlEl = null;
        /// <summary>
        /// Nesting depth of ordered lists: -1 outside any list, 0 inside an outer ol, 1 inside an
        /// ol nested in it.
        /// </summary>
        private int levelOfContentsList = -1;
        private Uri baseImageUri = null;
        private bool hasErrors = false;
        /// <summary>
        /// Keys are MD5 hashes of forward-slash paths; ReplacePath only accepts link targets whose
        /// hash is a key here, so this must be set before any a tag is parsed, or the lookup throws
        /// and the error is logged.
        /// </summary>
        private Dictionary<string, string> hashesAndFiles = null;
        /// <summary>
        /// Images already embedded, keyed by absolute URI; Parse does not clear it, so an image
        /// repeated in a later file reuses the first drawing.
        /// </summary>
        private Dictionary<string, Drawing> listImages = new Dictionary<string, Drawing>();
        public Uri BaseImageUri
        {
            get { return baseImageUri; }
            set { baseImageUri = value; }
        }
        public bool HasErrors
        {
            get { return hasErrors; }
            set { hasErrors = value; }
        }
        public Dictionary<string, string> HashesAndFiles
        {
            get { return hashesAndFiles; }
            set { hashesAndFiles = value; }
        }
        public Converter(WordprocessingDocument document)
        {
            this.document = document;
            // The tag handler table is built once per instance and shared by every Parse call.
            this.actions = InitTags();
        }
        /// <summary>
        /// Converts one file's markup and returns its blocks. isFirst adds the document start parts
        /// and section properties before parsing, isLast adds the end parts afterwards; a single
        /// file can set both. Any exception escaping here is wrapped in SqlDocException.
        /// </summary>
        public IList<OpenXmlCompositeElement> Parse(string html,bool isFirst,bool isLast,string relativeFilePath)
        {
            try
            {
                this.currentFile = relativeFilePath;
                // Empty input returns at once, before the isFirst and isLast steps, so those parts
                // are not added for an empty file.
                if (string.IsNullOrEmpty(html))
                    return new Paragraph[] { };
                // Fresh lists on each call keep blocks from an earlier file out of this result;
                // the caller receives the list instance itself.
                listOpenXmlEl = new List<OpenXmlElement>();
                listsOpenXmlElements = new List<OpenXmlCompositeElement>();
                documentTag = new DocumentTag(this.document);
                if (isFirst)
                {
                    documentTag.CreateStartParts();
                    document.MainDocumentPart.Document.Body.Append(DocumentTag.GenerateSectionProperties());
                }
                var descriptor = new MarkupLineReader(html);
                // Top-level pass with no stop tag; nested handlers recurse with their own tag name
                // as the stop.
                Parse(descriptor, null);
                if (isLast)
                {
                    documentTag.CreateEndParts();
                }
                return (listsOpenXmlElements);
            }
            catch (Exception ex)
            {
                throw new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_ParseException, ex);
            }
        }

        /// <summary>
        /// Replace relative path with Html filepath
        /// </summary>
        public string ReplacePath(string currentFile, string newFile, Converter converter, StreamWriter sw)
        {
            try
            {
                // Each leading ..\ or ../ is counted and stripped. The loop below then removes
                // count+1 trailing segments from currentFile: the first drops the file name, each
                // further one climbs a directory. Example: a/b/c.html with ../x.html gives count
                // 1, currentFile a, result a/x.html.
                var count = 0;
                while (newFile.StartsWith(@"..\") || newFile.StartsWith("../"))
                {
                    count++;
                    newFile = newFile.Remove(0, 3);
                }
                for (var i = 0; count != 0 && i <= count; i++)
                {
                    var index = currentFile.LastIndexOfAny(new[] { '\\', '/' });
                    currentFile = (index == -1) ? string.Empty : currentFile.Substring(0, index);
                }
                // With no ..\ prefix only the file name is cut and the trailing separator kept:
                // a/b/c.html becomes a/b/, and a bare c.html becomes empty.
                if (count == 0)
                {
                    var index = currentFile.LastIndexOfAny(new[] { '\\', '/' }) + 1;
                    if (index != -1)
                    {
                        currentFile = currentFile.Remove(index, currentFile.Length - index);
                    }
                }
                // Backslashes become / before hashing, so a target hashes the same whichever
                // separator Path.Combine or the href used; a target not listed in HashesAndFiles
                // yields an empty string.
                var combinedPath = Path.Combine(currentFile, newFile).Replace('\\', '/');
                var md5 = MenuParser.GetMd5Hash(combinedPath);
                return converter.HashesAndFiles.ContainsKey(md5) ? combinedPath : string.Empty;
            }
            catch (Exception ex)
            {
                // Failure is logged and flagged rather than thrown, so one bad link does not stop
                // the file.
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_ReplacePathException, ex));
                HasErrors = true;
            }
            return string.Empty;
        }
        /// <summary>
        /// Core loop shared by every handler: it reads lines until ReadLineMatching returns false
        /// for stopName, so a handler calling it with its own tag name consumes that element's
        /// content, and nesting is handled by recursion.
        /// </summary>
        private void Parse(MarkupLineReader descriptor, string stopName)
        {
            while (descriptor.ReadLineMatching(stopName))
            {
                if (descriptor.IsTagLine())
                {
                    Action<MarkupLineReader> action;
                    // Tags with no handler are skipped, but the text lines inside them still pass
                    // through this loop as runs.
                    if (actions.TryGetValue(descriptor.GetTagName(), out action))
                        action(descriptor);
                    continue;
                }
                //text
                var run = new Run(new OpenXmlElement[] { new Text(descriptor.GetCurrentLine()) { Space = SpaceProcessingModeValues.Preserve } });
                listOpenXmlEl.Add(run);
            }
        }
        private void StopContent(MarkupLineReader descriptor, string stopName)
        {
            Parse(descriptor, stopName);
        }
        private Dictionary<string, Action<MarkupLineReader>> InitTags()
        {
            // Lookup ignores case, so H1 and h1 share a handler. The p, th, br and hr entries do
            // not read to a closing tag; they only flush what is already pending.
            var result = new Dictionary<string, Action<MarkupLineReader>>(StringComparer.InvariantCultureIgnoreCase);
            result.Add("a", args => AddLink(args));
            result.Add("li", args => AddLi(args));
            result.Add("ol", args => AddOrderedList(args));
            result.Add("div", args => AddBlockParagraph(args));
            result.Add("p", args => AddParagraph(args));
            result.Add("th", args => AddParagraph(args));
            result.Add("br", args => AddParagraph(args));
            result.Add("hr", args => AddParagraph(args));
            result.Add("font", args => AddFont(args));
            result.Add("h1", args => AddHeadings(args));
            result.Add("h2", args => AddHeadings(args));
            result.Add("h3", args => AddHeadings(args));
            result.Add("h4", args => AddHeadings(args));
            result.Add("h5", args => AddHeadings(args));
            result.Add("h6", args => AddHeadings(args));
            result.Add("span", args => AddSpan(args));
            result.Add("body", args =>
            {
                try
                {
                    // Everything inside body is parsed first; whatever is still pending at its end
                    // becomes a final paragraph, unless a table is open.
                    StopContent(args, "body");
                    if (table == null)
                    {
                        Paragraph para = new Paragraph();
                        para.Append(listOpenXmlEl);
                        listOpenXmlEl.Clear();
                        FillListParts(para);
                    }
                }
                catch (Exception ex)
                {
                    ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddBodyActionException, ex));
                    HasErrors = true;
                }
            });
            result.Add("table", args =>
            {
                try
                {
                    // The table is scanned ahead to count rows for CreateTable, and the saved
                    // position is restored so the rows are then parsed normally. Counting stops at
                    // the closing table tag.
                    args.PushPosition();
                    var count = 0;
                    while (args.ReadLineMatching("table"))
                    {
                        if (args.GetTagName() == "tr")
                            count++;
                    }
                    args.PopPosition();
                    // The table goes into the output before its rows exist; rows and cells are
                    // appended to this same object while parsing, so they appear in the returned
                    // list.
                    table = DocumentTag.CreateTable(count);
                    AddTableParagraph(table);
                    Parse(args, "table");
                    // Resetting the field returns p, font and body to emitting top-level
                    // paragraphs.
                    table = null;
                }
                catch (Exception ex)
                {
                    ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddTableActionException, ex));
                    HasErrors = true;
                }
            });
            // Section tags create a cell in the current row and read until a line matching /td,
            // placing that content in the cell.
            result.Add("thead", args => AddElementContentWithoutTag(args));
            result.Add("tbody", args => AddElementContentWithoutTag(args));
            result.Add("tfoot", args => AddElementContentWithoutTag(args));
            result.Add("tr", args => AddTR(args));
            result.Add("td", args => AddElementContent(args));
            result.Add("img", args => AddImage(args));
            return result;
        }

        #region actionsAdd

        /// <summary>
        /// Add imagedata into document
        /// </summary>
        private void AddImage(MarkupLineReader descriptor)
        {
            try
            {
                // Only the file name of src is kept: leading / and . are trimmed and directories
                // dropped. Example: ../img/logo.png becomes logo.png, resolved against
                // BaseImageUri. Two sources with the same file name in different folders therefore
                // share one cache entry.
                Drawing drawing = null;
                var filePath = descriptor.GetAttributes().GetAttribute("src");
                filePath = filePath.TrimStart(new char[] { '/', '.' });
                filePath = Path.GetFileName(filePath);
                if (filePath != null)
                {
                    Uri fileUri = null;
                    if (Uri.TryCreate(filePath, UriKind.RelativeOrAbsolute, out fileUri))
                    {
                        var altAttr = descriptor.GetAttributes().GetAttribute("alt");
                        if (!fileUri.IsAbsoluteUri && BaseImageUri != null)
                            fileUri = new Uri(baseImageUri, fileUri);
                        // BaseImageUri must be set here; the Uri constructor throws on a null
                        // base, and the error is logged.
                        var fileRelative = new Uri(baseImageUri, filePath);
                        //Check if image is already in Word file
                        if (listImages.Keys.Contains(fileRelative.AbsoluteUri))
                        {
                            //if we find a drawing match key, we clone the node for writing the same image to avoid duplicating files in document
                            drawing = (Drawing)listImages[fileRelative.AbsoluteUri].CloneNode(true);
                        }
                        else
                        {
                            //we create a drawing and compare it with the next image to see if it is the same
                            drawing = documentTag.AddImagePart(fileRelative, filePath, altAttr);
                            // The first drawing of each image is cached and also placed in the
                            // document; later uses get deep clones, because an OpenXML element can
                            // have only one parent.
                            listImages.Add(fileRelative.AbsoluteUri, drawing);
                        }
                    }
                }
                // An image that could not be resolved adds nothing, and no error is flagged.
                if (drawing != null)
                {
                    var run = new Run(new[] { drawing });
                    listOpenXmlEl.Add(run);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddImageActionException, ex));
                HasErrors = true;
            }
        }



        /// <summary>
        /// Add list item
        /// </summary>
        private void AddLi(MarkupLineReader descriptor)
        {
            try
            {
                // A new li first flushes the previous item's pending content as a list paragraph
                // at the current depth; only the first pending element is passed to
                // CreateListElement.
                if (listOpenXmlEl.Count > 0)
                {
                    var para = DocumentTag.CreateListElement(levelOfContentsList, listOpenXmlEl.First());
                    listOpenXmlEl.Clear();
                    FillListParts(para);
                }
                Parse(descriptor, "li");
                // Content collected for the item itself is kept after parsing, so it is emitted
                // when the next item or the list end flushes it.
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddLiActionException, ex));
                HasErrors = true;
            }
        }

        /// <summary>
        /// Add ordered list
        /// </summary>
        private void AddOrderedList(MarkupLineReader descriptor)
        {
            try
            {
                // Depth rises before the items are parsed, so items of an outer ol are created at
                // level 0.
                levelOfContentsList++;
                Parse(descriptor, "ol");
                // The last item has no following li to trigger the flush in AddLi, so it is
                // flushed here.
                if (listOpenXmlEl.Count > 0)
                {
                    var para = DocumentTag.CreateListElement(levelOfContentsList, listOpenXmlEl.First());
                    listOpenXmlEl.Clear();
                    FillListParts(para);
                }
                listOpenXmlEl.Clear();
                levelOfContentsList--;
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddOrderedListActionException, ex));
                HasErrors = true;
            }
        }

        /// <summary>
        /// Overwriting href to point on file itself and style them with hyperlink style
        /// </summary>
        private void AddLink(MarkupLineReader descriptor)
        {
            try
            {
                // href is read while the reader is still on the opening tag, before Parse advances
                // it.
                var url = descriptor.GetAttributes().GetAttribute("href");
                Parse(descriptor, "a");
                // The resolved path, or an empty string when the target is not listed in
                // HashesAndFiles, is hashed into the bookmark anchor.
                url = ReplacePath(this.currentFile, url, this, null);
                var md5 = MenuParser.GetMd5Hash(url);
                var newHyperlink = new Hyperlink
                {
                    Anchor = md5
                };
                Run run = new Run();
                var sb = new StringBuilder();
                // Link text is the concatenated text of pending runs whose first child is Text;
                // images and other elements are not carried into the hyperlink.
                foreach (var childElement in listOpenXmlEl)
                {
                    if (childElement != null &&
                        childElement.FirstChild != null &&
                        childElement is Run &&
                        childElement.FirstChild is Text)
                    {
                        var text = childElement.FirstChild as Text;
                        sb.Append(text.InnerText);
                    }
                }
                var value = sb.ToString();
                // Empty or whitespace-only text returns early, leaving the pending list untouched
                // and adding no hyperlink.
                if (string.IsNullOrEmpty(value) || string.IsNullOrWhiteSpace(value))
                    return;
                System.Diagnostics.Debug.Assert(!string.IsNullOrEmpty(value) && !string.IsNullOrWhiteSpace(value));
                RunProperties runProperties = new RunProperties();
                RunStyle runStyle = new RunStyle() { Val = "Hyperlink" };
                runProperties.Append(runStyle);
                run.Append(runProperties);
                run.Append(new Text(value));
                newHyperlink.Append(run);
                // The pending elements are replaced by the single hyperlink, which the enclosing
                // block handler then wraps.
                listOpenXmlEl.Clear();
                listOpenXmlEl.Add(newHyperlink);
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddLinkActionException, ex));
                HasErrors = true;
            }
        }

        /// <summary>
        /// Write text in a paragraph
        /// </summary>
        private void AddBlockParagraph(MarkupLineReader descriptor)
        {
            try
            {
                Parse(descriptor, "div");
                // The Paragraph constructor appends the pending elements as children; Clear only
                // empties the list, and is needed because those elements now have a parent and
                // could not be appended again.
                Paragraph paragraph = new Paragraph(listOpenXmlEl);
                listOpenXmlEl.Clear();
                FillListParts(paragraph);
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddBlockParagraphActionException, ex));
                HasErrors = true;
            }
        }

        /// <summary>
        /// Add html content to document either within paragraph or in table Cell
        /// </summary>
        private void AddParagraph(MarkupLineReader descriptor)
        {
            try
            {
                // No content is read here: what was pending before the tag is flushed as a
                // paragraph, an empty one if nothing was pending. Inside a table nothing happens,
                // so pending content stays for the next cell.
                if (table == null)
                {
                    listsOpenXmlElements.Add(new Paragraph(listOpenXmlEl));
                    listOpenXmlEl.Clear();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddParagraphActionException, ex));
                HasErrors = true;
            }
        }

        /// <summary>
        /// Add textual content in a paragraph
        /// </summary>
        private void AddSpan(MarkupLineReader descriptor)
        {
            try
            {
                // The paragraph is emitted whether or not a table is open.
                Parse(descriptor, "span");
                var para = new Paragraph(listOpenXmlEl);
                listOpenXmlEl.Clear();
                FillListParts(para);
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddSpanActionException, ex));
                HasErrors = true;
            }
        }

        /// <summary>
        /// Add textual content in a paragraph when outside a table
        /// </summary>
        private void AddFont(MarkupLineReader descriptor)
        {
            try
            {
                Parse(descriptor, "font");
                // Inside a table the font content stays pending and is taken by the cell that is
                // parsed next.
                if (table == null)
                {
                    Paragraph para = new Paragraph();
                    para.Append(listOpenXmlEl);
                    listOpenXmlEl.Clear();
                    FillListParts(para);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddFontActionException, ex));
                HasErrors = true;
            }
        }

        /// <summary>
        /// Add textual content in specified hX Heading
        /// </summary>
        private void AddHeadings(MarkupLineReader descriptor)
        {
            try
            {
                // The level digit is the third character of the tag line, so the line must start
                // with <h: <h3> gives '3' and the stop tag h3.
                var headingType = descriptor.GetCurrentLine()[2];
                Parse(descriptor, "h" + headingType);

                Paragraph para = null;
                switch (headingType)
                {
                    case '1':
                        para = DocumentTag.CreateH1();
                        break;
                    case '2':
                        para = DocumentTag.CreateH2();
                        break;
                    case '3':
                        para = DocumentTag.CreateH3();
                        break;
                    case '4':
                        para = DocumentTag.CreateH4();
                        break;
                    case '5':
                        para = DocumentTag.CreateH5();
                        break;
                    case '6':
                        para = DocumentTag.CreateH6();
                        break;
                }
                // A character outside 1 to 6 leaves para null, and the pending content stays for a
                // later block.
                if (para != null)
                {
                    para.Append(listOpenXmlEl);
                    listOpenXmlEl.Clear();
                    FillListParts(para);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddHeadingsActionException, ex));
                HasErrors = true;
            }
        }

        /// <summary>
        /// Add textual content in a TD Element
        /// </summary>
        private void AddElementContent(MarkupLineReader descriptor)
        {
            try
            {
                // The cell is added to whichever row the last tr tag created, so a row must be
                // created before this runs.
                TableCell tableCell = DocumentTag.CreateTD(row);
                // The pending list is not cleared first, so text pending from before the td tag,
                // such as text kept by p inside the table, also lands in this cell.
                Parse(descriptor, "td");

                Paragraph para = new Paragraph();
                para.Append(listOpenXmlEl);
                tableCell.Append(para);
                listOpenXmlEl.Clear();
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddElementContentActionException, ex));
                HasErrors = true;
            }
        }
        private void AddElementContentWithoutTag(MarkupLineReader descriptor)
        {
            try
            {
                // Same as the td handler except that parsing stops at a line matching /td rather
                // than td.
                TableCell tableCell = DocumentTag.CreateTD(row);
                Parse(descriptor, "/td");

                Paragraph para = new Paragraph();
                para.Append(listOpenXmlEl);
                tableCell.Append(para);
                listOpenXmlEl.Clear();
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddElementContentWithoutTagActionException, ex));
                HasErrors = true;
            }
        }

        /// <summary>
        /// Add a TR turplerow
        /// </summary>
        private void AddTR(MarkupLineReader descriptor)
        {
            try
            {
                // The tr tag only opens a new row on the current table; its cell content comes
                // from the td, thead, tbody or tfoot handlers.
                row = DocumentTag.CreateTR(table);
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddTRActionException, ex));
                HasErrors = true;
            }
        }

        #endregion

        #region AddToListParts

        /// <summary>
        /// Add an OpenXMLCompositeElement
        /// </summary>
        private void FillListParts(OpenXmlCompositeElement documentElement)
        {
            try
            {
                // Every block handler funnels through here, so blocks appear in the order they
                // close, not open: a div holding a heading lists the heading before the div
                // paragraph.
                listsOpenXmlElements.Add(documentElement);
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_FillListPartsException, ex));
                HasErrors = true;
            }
        }

        /// <summary>
        /// Add a table
        /// </summary>
        private void AddTableParagraph(Table table)
        {
            try
            {
                // The table enters the output when its tag is met, so it precedes any paragraphs
                // emitted while its rows are parsed.
                listsOpenXmlElements.Add(table);
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException(Resources.ResourceErrorMessage, Resources.Txt_AddTableParagraphException, ex));
                HasErrors = true;
            }
        }

        #endregion

    }
}
