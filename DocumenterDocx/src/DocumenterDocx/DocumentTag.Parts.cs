using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using A = DocumentFormat.OpenXml.Drawing;

namespace DocumenterDocx
{
    /// <summary>
    /// The package this instance fills, the elements the converter builds its pages from, and the
    /// parts CreateEndParts adds.
    /// </summary>
    public sealed partial class DocumentTag
    {
        private readonly WordprocessingDocument wordprocessingDocument;
        private readonly MainDocumentPart mainDocumentPart;

        // The last drawing and picture ids given out; zero until AddImagePart first scans the body.
        private uint drawingId;
        private uint pictureId;

        public DocumentTag(WordprocessingDocument wordprocessingDocument)
        {
            this.wordprocessingDocument = wordprocessingDocument;
            mainDocumentPart = wordprocessingDocument.MainDocumentPart;
        }

        /// <summary>
        /// A Letter page, portrait, with one-inch margins.
        /// </summary>
        public static SectionProperties GenerateSectionProperties()
        {
            return new SectionProperties(
                new PageSize { Width = 12240U, Height = 15840U },
                new PageMargin { Top = 1440, Right = 1440U, Bottom = 1440, Left = 1440U, Header = 720U, Footer = 720U, Gutter = 0U },
                new Columns { Space = "720" },
                new DocGrid { LinePitch = 360 });
        }

        /// <summary>
        /// An empty bordered table across the page width. Its rows are added by CreateTR as the
        /// converter reaches them; rowCount is the number of rows it counted ahead.
        /// </summary>
        public static Table CreateTable(int rowCount)
        {
            return new Table(
                new TableProperties(
                    new TableWidth { Width = "5000", Type = TableWidthUnitValues.Pct },
                    new TableBorders(
                        new TopBorder { Val = BorderValues.Single, Size = 4U },
                        new LeftBorder { Val = BorderValues.Single, Size = 4U },
                        new BottomBorder { Val = BorderValues.Single, Size = 4U },
                        new RightBorder { Val = BorderValues.Single, Size = 4U },
                        new InsideHorizontalBorder { Val = BorderValues.Single, Size = 4U },
                        new InsideVerticalBorder { Val = BorderValues.Single, Size = 4U })),
                new TableGrid());
        }

        /// <summary>
        /// Adds a new row at the end of the table.
        /// </summary>
        public static TableRow CreateTR(Table table)
        {
            return table.AppendChild(new TableRow());
        }

        /// <summary>
        /// Adds a new cell at the end of the row; the caller adds its paragraph.
        /// </summary>
        public static TableCell CreateTD(TableRow row)
        {
            return row.AppendChild(new TableCell(new TableCellProperties(new TableCellWidth { Width = "0", Type = TableWidthUnitValues.Auto })));
        }

        /// <summary>
        /// A bulleted paragraph of the numbering part's list (NumberID 1) at the given level.
        /// </summary>
        public static Paragraph CreateListElement(int level, OpenXmlElement content)
        {
            return new Paragraph(
                new ParagraphProperties(
                    new ParagraphStyleId { Val = "WW-ListParagraph" },
                    new NumberingProperties(new NumberingLevelReference { Val = level }, new NumberingId { Val = 1 })),
                content);
        }

        public static Paragraph CreateH1()
        {
            return CreateHeading("WW-Heading1");
        }

        public static Paragraph CreateH2()
        {
            return CreateHeading("WW-Heading2");
        }

        public static Paragraph CreateH3()
        {
            return CreateHeading("WW-Heading3");
        }

        // The styles part has three heading levels; the deeper headings take the third.
        public static Paragraph CreateH4()
        {
            return CreateHeading("WW-Heading3");
        }

        public static Paragraph CreateH5()
        {
            return CreateHeading("WW-Heading3");
        }

        public static Paragraph CreateH6()
        {
            return CreateHeading("WW-Heading3");
        }

        private static Paragraph CreateHeading(string styleId)
        {
            return new Paragraph(new ParagraphProperties(new ParagraphStyleId { Val = styleId }));
        }

        private void BuildSettingsPart(DocumentSettingsPart part)
        {
            part.Settings = new Settings(
                new Zoom { Percent = "100" },
                new DefaultTabStop { Val = 720 },
                new CharacterSpacingControl { Val = CharacterSpacingValues.DoNotCompress },
                new Compatibility(new CompatibilitySetting { Name = CompatSettingNameValues.CompatibilityMode, Uri = "http://schemas.microsoft.com/office/word", Val = "14" }));
        }

        private void PopulateStylesWithEffectsPart(StylesWithEffectsPart part)
        {
            part.Styles = CreateStyles();
        }

        private void PopulateStyleDefinitionsPart(StyleDefinitionsPart part)
        {
            part.Styles = CreateStyles();
        }

        /// <summary>
        /// The document defaults and the base styles that BuildStyleDefinitions' styles are based
        /// on, followed by those styles.
        /// </summary>
        private Styles CreateStyles()
        {
            Styles styles = new Styles(
                new DocDefaults(
                    new RunPropertiesDefault(new RunPropertiesBaseStyle(
                        new RunFonts { Ascii = "Calibri", HighAnsi = "Calibri", ComplexScript = "Times New Roman" },
                        new FontSize { Val = "22" },
                        new FontSizeComplexScript { Val = "22" },
                        new Languages { Val = "en-US", EastAsia = "en-US" })),
                    new ParagraphPropertiesDefault(new ParagraphPropertiesBaseStyle(
                        new SpacingBetweenLines { After = "200", Line = "276", LineRule = LineSpacingRuleValues.Auto }))),
                new Style(new StyleName { Val = "Normal" }, new PrimaryStyle()) { Type = StyleValues.Paragraph, StyleId = "Normal", Default = true },
                new Style(new StyleName { Val = "Default Paragraph Font" }, new UIPriority { Val = 1 }, new SemiHidden(), new UnhideWhenUsed()) { Type = StyleValues.Character, StyleId = "DefaultParagraphFont", Default = true },
                new Style(new StyleName { Val = "Normal Table" }, new UIPriority { Val = 99 }, new SemiHidden(), new UnhideWhenUsed()) { Type = StyleValues.Table, StyleId = "TableNormal", Default = true });
            BuildStyleDefinitions(styles);
            return styles;
        }

        /// <summary>
        /// The Office colours and fonts, with plain format styles.
        /// </summary>
        private void BuildThemePart(ThemePart part)
        {
            A.RgbColorModelHex Rgb(string value) => new A.RgbColorModelHex { Val = value };
            A.SolidFill Fill() => new A.SolidFill(new A.SchemeColor { Val = A.SchemeColorValues.PhColor });
            A.Outline Line() => new A.Outline(Fill()) { Width = 9525 };
            A.EffectStyle Effect() => new A.EffectStyle(new A.EffectList());
            T Fonts<T>(T fonts, string latin) where T : OpenXmlCompositeElement
            {
                fonts.Append(new A.LatinFont { Typeface = latin }, new A.EastAsianFont { Typeface = string.Empty }, new A.ComplexScriptFont { Typeface = string.Empty });
                return fonts;
            }

            part.Theme = new A.Theme(
                new A.ThemeElements(
                    new A.ColorScheme(
                        new A.Dark1Color(new A.SystemColor { Val = A.SystemColorValues.WindowText, LastColor = "000000" }),
                        new A.Light1Color(new A.SystemColor { Val = A.SystemColorValues.Window, LastColor = "FFFFFF" }),
                        new A.Dark2Color(Rgb("1F497D")),
                        new A.Light2Color(Rgb("EEECE1")),
                        new A.Accent1Color(Rgb("4F81BD")),
                        new A.Accent2Color(Rgb("C0504D")),
                        new A.Accent3Color(Rgb("9BBB59")),
                        new A.Accent4Color(Rgb("8064A2")),
                        new A.Accent5Color(Rgb("4BACC6")),
                        new A.Accent6Color(Rgb("F79646")),
                        new A.Hyperlink(Rgb("0000FF")),
                        new A.FollowedHyperlinkColor(Rgb("800080"))) { Name = "Office" },
                    new A.FontScheme(Fonts(new A.MajorFont(), "Cambria"), Fonts(new A.MinorFont(), "Calibri")) { Name = "Office" },
                    new A.FormatScheme(
                        new A.FillStyleList(Fill(), Fill(), Fill()),
                        new A.LineStyleList(Line(), Line(), Line()),
                        new A.EffectStyleList(Effect(), Effect(), Effect()),
                        new A.BackgroundFillStyleList(Fill(), Fill(), Fill())) { Name = "Office" }),
                new A.ObjectDefaults(),
                new A.ExtraColorSchemeList()) { Name = "Office Theme" };
        }

        private void WriteFontTable(FontTablePart part)
        {
            part.Fonts = new Fonts(
                new Font { Name = "Calibri" },
                new Font { Name = "Times New Roman" },
                new Font { Name = "Courier New" },
                new Font { Name = "Cambria" });
        }

        private void WriteWebSettings(WebSettingsPart part)
        {
            part.WebSettings = new WebSettings(new OptimizeForBrowser(), new AllowPNG());
        }
    }
}
