/*
 * Builds pieces of a WordprocessingML package: an inline picture drawing from an image downloaded
 * from a URL, and the fixed sets of package parts written before and after the body content.
 * AddImagePart seeds two id counters, drawingId and pictureId, once by scanning the drawings
 * already in the body, then raises them for each new image so each drawing it creates carries
 * fresh ids. CreateStartParts adds extended properties and numbering definitions, and
 * CreateEndParts adds settings, styles, theme, font table and web settings parts and then applies
 * package properties. The methods share the mainDocumentPart and wordprocessingDocument fields and
 * the two id counters.
 */
using System;
using System.IO;
using System.Net;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Drawing.Pictures;
using DocumentFormat.OpenXml.ExtendedProperties;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using A = DocumentFormat.OpenXml.Drawing;
using DW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using PIC = DocumentFormat.OpenXml.Drawing.Pictures;

namespace DocumenterDocx
{
    public sealed partial class DocumentTag
    {
        public Drawing AddImagePart(Uri imageUrl, string imageSource, string alt)
        {
            // A zero pictureId marks counters that are not yet seeded; after seeding, pictureId is
            // at least 1, so this scan runs only once per instance, even when a later download
            // fails.
            if (pictureId == 0)
            {
                drawingId = 1;
                pictureId = 1;
                // Each counter ends the loop at the largest id found for its kind, or 1 if none is
                // larger.
                foreach (var drawing in mainDocumentPart.Document.Body.Descendants<Drawing>())
                {
                    var docPropertiesId = drawing.Inline.DocProperties.Id;
                    if (docPropertiesId > drawingId)
                        drawingId = docPropertiesId;

                    var nonVisualPictureProperties = drawing.Inline.Graphic.GraphicData.GetFirstChild<DocumentFormat.OpenXml.Drawing.Pictures.NonVisualPictureProperties>();

                    // Drawings whose graphic data has no picture properties still count toward
                    // drawingId but add nothing to pictureId.
                    if (nonVisualPictureProperties == null) continue;
                    if (nonVisualPictureProperties.NonVisualDrawingProperties.Id > pictureId)
                        pictureId = nonVisualPictureProperties.NonVisualDrawingProperties.Id;
                }
                // Example: if the largest existing docPr id is 5, drawingId becomes 6 here and 7
                // after the increment below, so the new drawing gets 7; with no drawings it stays
                // 1 and the first new drawing gets 2.
                if (drawingId > 1)
                    drawingId += 1;
                if (pictureId > 1)
                    pictureId += 1;
            }

            byte[] imageBytes;
            // Any failure while downloading returns null before an image part is added, so a
            // failed URL leaves the package unchanged.
            var webClient = new WebClient();
            try
            {
                imageBytes = webClient.DownloadData(imageUrl);
            }
            catch (WebException)
            {
                return null;
            }
            catch (Exception)
            {
                return null;
            }

            // A null download result is also treated as no image.
            if (imageBytes == null) return null;
            // The part is registered with the PNG content type whatever format the downloaded
            // bytes are in.
            var imagePartType = ImagePartType.Png;
            var imagePart = mainDocumentPart.AddImagePart(imagePartType);
            // Encoding to Base64 and decoding back gives the same bytes, which the memory stream
            // then feeds into the image part.
            var stream = new MemoryStream(Convert.FromBase64String(Convert.ToBase64String(imageBytes)));
            imagePart.FeedData(stream);
            stream.Close();
            // This relationship id is what the Blip's Embed attribute uses to point the picture at
            // the image part just added.
            var relationshipId = mainDocumentPart.GetIdOfPart(imagePart);

            long width;
            long height;

            // Sizes are in EMUs, 914400 per inch, so 152400 makes every image a fixed square of
            // one sixth of an inch, 12 points, on each side.
            height = 152400;
            width = 152400;

            // Incrementing before use gives this drawing ids above every id seen so far, and
            // repeated calls keep handing out new ones.
            drawingId++;
            pictureId++;

            // Extent and Transform2D share the same width and height so the frame and the picture
            // have one size; imageSource names both the frame and the picture, while alt is set
            // only as the picture description.
            var element = new Drawing(
                new DW.Inline(
                    new DW.Extent { Cx = width, Cy = height },
                    new DW.EffectExtent()
                        {
                            LeftEdge = 19050L,
                            TopEdge = 0L,
                            RightEdge = 0L,
                            BottomEdge = 0L
                        },
                    new DW.DocProperties
                        {
                            Id = drawingId,
                            Name = imageSource,
                            Description = string.Empty
                        },
                    new DW.NonVisualGraphicFrameDrawingProperties(
                        new A.GraphicFrameLocks { NoChangeAspect = true }),
                    new Graphic(
                        new GraphicData(
                            new PIC.Picture(
                                new PIC.NonVisualPictureProperties(
                                    new PIC.NonVisualDrawingProperties
                                        {
                                            Id = pictureId,
                                            Name = imageSource,
                                            Description = alt
                                        },
                                    new PIC.NonVisualPictureDrawingProperties(
                                        new A.PictureLocks
                                            {
                                                NoChangeAspect = true,
                                                NoChangeArrowheads = true
                                            })),
                                new PIC.BlipFill(
                                    new Blip
                                        {
                                            Embed = relationshipId
                                        },
                                    new SourceRectangle(),
                                    new Stretch(
                                        new FillRectangle())),
                                new PIC.ShapeProperties(
                                    new Transform2D(
                                        new Offset { X = 0L, Y = 0L },
                                        new Extents { Cx = width, Cy = height }),
                                    new PresetGeometry(
                                        new AdjustValueList()
                                        )
                                        { Preset = ShapeTypeValues.Rectangle }) { BlackWhiteMode = BlackWhiteModeValues.Auto })
                                ) { Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture" })
                    ) { DistanceFromTop = 0U, DistanceFromBottom = 0U, DistanceFromLeft = 0U, DistanceFromRight = 0U });
            return element;
        }

        /// <summary>
        /// The extended properties part hangs off the package with relationship id rId4, and
        /// numbering definitions hang off the main document part with rId1.
        /// </summary>
        public void CreateStartParts()
        {
            var propertiesPart = wordprocessingDocument.AddNewPart<ExtendedFilePropertiesPart>("rId4");
            FillExtendedProperties(propertiesPart);

            var numberingDefinitionsPart = mainDocumentPart.AddNewPart<NumberingDefinitionsPart>("rId1");
            BuildNumberingDefinitions(numberingDefinitionsPart);
        }

        /// <summary>
        /// rId4 here belongs to the main document part, a different relationship owner from the
        /// package-level rId4 used in CreateStartParts.
        /// </summary>
        public void CreateEndParts()
        {
            var documentSettingsPart = mainDocumentPart.AddNewPart<DocumentSettingsPart>("rId4");
            BuildSettingsPart(documentSettingsPart);

            var stylesWithEffectsPart = mainDocumentPart.AddNewPart<StylesWithEffectsPart>("rId2");
            PopulateStylesWithEffectsPart(stylesWithEffectsPart);

            // No id is given for the style definitions part, so the SDK assigns its relationship
            // id.
            var styleDefinitionsPart = mainDocumentPart.AddNewPart<StyleDefinitionsPart>();
            PopulateStyleDefinitionsPart(styleDefinitionsPart);

            var themePart = mainDocumentPart.AddNewPart<ThemePart>("rId3");
            BuildThemePart(themePart);

            var fontTablePart = mainDocumentPart.AddNewPart<FontTablePart>("rId5");
            WriteFontTable(fontTablePart);

            var webSettingsPart = mainDocumentPart.AddNewPart<WebSettingsPart>("rId6");
            WriteWebSettings(webSettingsPart);

            // Package properties are applied last, after all main document parts have been added.
            ApplyPackageProperties(wordprocessingDocument);
        }

        #region Parts Constructors
        /// <summary>
        /// Fills the extended properties with fixed values; the counts, template and application
        /// fields are literals and are not computed from the document content.
        /// </summary>
        private void FillExtendedProperties(ExtendedFilePropertiesPart part)
        {
            var properties1 = new DocumentFormat.OpenXml.ExtendedProperties.Properties();
            // The vt prefix is declared for the variant types namespace used by extended
            // properties.
            properties1.AddNamespaceDeclaration("vt", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes");
            var template = new Template { Text = "Normal.dotm" };
            var totalTime = new TotalTime { Text = "2" };
            var pages = new Pages { Text = "1" };
            var words = new Words { Text = "26" };
            var characters = new Characters { Text = "154" };
            var application = new Application { Text = "Microsoft Macintosh Word" };
            var documentSecurity = new DocumentSecurity { Text = "0" };
            var lines = new Lines { Text = "1" };
            var paragraphs = new Paragraphs { Text = "1" };
            var scaleCrop = new ScaleCrop { Text = "false" };
            var company = new Company { Text = string.Empty };
            var linksUpToDate = new LinksUpToDate { Text = "false" };
            var charactersWithSpaces = new CharactersWithSpaces { Text = "180" };
            var sharedDocument = new SharedDocument { Text = "false" };
            var hyperlinksChanged = new HyperlinksChanged { Text = "false" };
            var applicationVersion = new ApplicationVersion { Text = "14.0000" };

            properties1.Append(
                template,
                totalTime,
                pages,
                words,
                characters,
                application,
                documentSecurity,
                lines,
                paragraphs,
                scaleCrop,
                company,
                linksUpToDate,
                charactersWithSpaces,
                sharedDocument,
                hyperlinksChanged,
                applicationVersion);

            // Assigning Properties sets the root element that the part will hold.
            part.Properties = properties1;
        }
        #endregion
    }
}
