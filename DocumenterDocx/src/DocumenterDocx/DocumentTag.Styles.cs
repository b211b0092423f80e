/*
 * Builds seven Word style definitions as Open XML objects and appends them to a styles element the
 * caller passes in, as one part of the partial DocumentTag class. Each style is put together the
 * same way: create the Style with its type and id, create its child elements, fill its paragraph
 * and run property containers, then append the children in a fixed order. Nothing is added to the
 * styles collection until all seven objects are complete, and they go in at the end in the order
 * style1 to style7. Two of the styles, WW-ListParagraph and WW-Hyperlink, name each other as
 * linked styles, so they have to be kept as a pair.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;


using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;


using DocumenterHtml;

namespace DocumenterDocx
{
    public sealed partial class DocumentTag
    {

        /// <summary>
        /// Adds the styles without looking for ids already present, so a second call on the same
        /// element appends all seven again with the same ids. If styles is null, the first Append
        /// at the end throws a NullReferenceException.
        /// </summary>
        private void BuildStyleDefinitions(Styles styles)
        {
            // Style
            Style style1 = new Style() { Type = StyleValues.Paragraph, StyleId = "WW-ColorfulList-Accent11" };
            // Here the display name equals the id, while the heading styles below pair WW-
            // prefixed ids with names such as "Heading 1". Paragraphs refer to a style by its
            // StyleId, not by this name.
            StyleName styleName1987 = new StyleName() { Val = "WW-ColorfulList-Accent11" };
            BasedOn basedOn1884 = new BasedOn() { Val = "Normal" };
            NextParagraphStyle nextParagraphStyle1579 = new NextParagraphStyle() { Val = "Normal" };
            UIPriority uIPriority572 = new UIPriority() { Val = 39 };
            SemiHidden semiHidden358 = new SemiHidden();
            UnhideWhenUsed unhideWhenUsed541 = new UnhideWhenUsed();
            PrimaryStyle primaryStyle111 = new PrimaryStyle();
            // Every style in this method carries this same rsid value.
            Rsid rsid646 = new Rsid() { Val = "00DA4ABC" };
            StyleParagraphProperties styleParagraphProperties350 = new StyleParagraphProperties();
            // In the wordprocessing schema, outline levels 0 to 8 stand for levels 1 to 9, and 9
            // means body text, so this style gets no level in a document outline.
            OutlineLevel outlineLevel116 = new OutlineLevel() { Val = 9 };

            styleParagraphProperties350.Append(outlineLevel116);

            StyleRunProperties styleRunProperties533 = new StyleRunProperties();
            Languages languages618 = new Languages() { Val = "en-US", EastAsia = "en-US" };

            styleRunProperties533.Append(languages618);
            // The children follow the schema's sequence for a style element: name, basedOn, next,
            // link, autoRedefine, uiPriority, semiHidden, unhideWhenUsed, qFormat, rsid, pPr, rPr.
            // Word can reject a styles part whose children are out of that order, so keep it when
            // adding elements here or below.
            style1.Append(styleName1987);
            style1.Append(basedOn1884);
            style1.Append(nextParagraphStyle1579);
            style1.Append(uIPriority572);
            style1.Append(semiHidden358);
            style1.Append(unhideWhenUsed541);
            style1.Append(primaryStyle111);
            style1.Append(rsid646);
            style1.Append(styleParagraphProperties350);
            style1.Append(styleRunProperties533);

            // Style
            Style style2 = new Style() { Type = StyleValues.Paragraph, StyleId = "WW-Heading1" };
            StyleName styleName1988 = new StyleName() { Val = "Heading 1" };
            BasedOn basedOn1885 = new BasedOn() { Val = "Normal" };
            NextParagraphStyle nextParagraphStyle1580 = new NextParagraphStyle() { Val = "Normal" };
            // AutoRedefine lets Word update the style from direct formatting applied to a
            // paragraph that uses it.
            AutoRedefine autoRedefine370 = new AutoRedefine();
            UIPriority uIPriority573 = new UIPriority() { Val = 39 };
            UnhideWhenUsed unhideWhenUsed542 = new UnhideWhenUsed();
            Rsid rsid647 = new Rsid() { Val = "00DA4ABC" };
            StyleParagraphProperties styleParagraphProperties351 = new StyleParagraphProperties();
            // Spacing values are in twentieths of a point, so After = "80" leaves 4 pt below each
            // heading paragraph.
            SpacingBetweenLines spacingBetweenLines353 = new SpacingBetweenLines() { After = "80" };

            styleParagraphProperties351.Append(spacingBetweenLines353);

            style2.Append(styleName1988);
            style2.Append(basedOn1885);
            style2.Append(nextParagraphStyle1580);
            style2.Append(autoRedefine370);
            style2.Append(uIPriority573);
            style2.Append(unhideWhenUsed542);
            style2.Append(rsid647);
            style2.Append(styleParagraphProperties351);

            // Style
            Style style3 = new Style() { Type = StyleValues.Paragraph, StyleId = "WW-Heading2" };
            StyleName styleName1989 = new StyleName() { Val = "Heading 2" };
            BasedOn basedOn1886 = new BasedOn() { Val = "Normal" };
            NextParagraphStyle nextParagraphStyle1581 = new NextParagraphStyle() { Val = "Normal" };
            AutoRedefine autoRedefine371 = new AutoRedefine();
            UIPriority uIPriority574 = new UIPriority() { Val = 39 };
            UnhideWhenUsed unhideWhenUsed543 = new UnhideWhenUsed();
            Rsid rsid648 = new Rsid() { Val = "00DA4ABC" };
            StyleParagraphProperties styleParagraphProperties352 = new StyleParagraphProperties();
            SpacingBetweenLines spacingBetweenLines354 = new SpacingBetweenLines() { After = "80" };
            // Same as Heading 1 plus a left indent of 720 twentieths of a point, which is 0.5
            // inch. Heading 3 doubles this to 1440, or 1 inch, giving one step of indent per
            // level.
            Indentation indentation166 = new Indentation() { Left = "720" };

            styleParagraphProperties352.Append(spacingBetweenLines354);
            styleParagraphProperties352.Append(indentation166);

            style3.Append(styleName1989);
            style3.Append(basedOn1886);
            style3.Append(nextParagraphStyle1581);
            style3.Append(autoRedefine371);
            style3.Append(uIPriority574);
            style3.Append(unhideWhenUsed543);
            style3.Append(rsid648);
            style3.Append(styleParagraphProperties352);

            // Style
            Style style4 = new Style() { Type = StyleValues.Paragraph, StyleId = "WW-Heading3" };
            StyleName styleName1990 = new StyleName() { Val = "Heading 3" };
            BasedOn basedOn1887 = new BasedOn() { Val = "Normal" };
            NextParagraphStyle nextParagraphStyle1582 = new NextParagraphStyle() { Val = "Normal" };
            AutoRedefine autoRedefine372 = new AutoRedefine();
            UIPriority uIPriority575 = new UIPriority() { Val = 39 };
            UnhideWhenUsed unhideWhenUsed544 = new UnhideWhenUsed();
            Rsid rsid649 = new Rsid() { Val = "00DA4ABC" };
            StyleParagraphProperties styleParagraphProperties353 = new StyleParagraphProperties();
            SpacingBetweenLines spacingBetweenLines355 = new SpacingBetweenLines() { After = "80" };
            Indentation indentation167 = new Indentation() { Left = "1440" };

            styleParagraphProperties353.Append(spacingBetweenLines355);
            styleParagraphProperties353.Append(indentation167);

            style4.Append(styleName1990);
            style4.Append(basedOn1887);
            style4.Append(nextParagraphStyle1582);
            style4.Append(autoRedefine372);
            style4.Append(uIPriority575);
            style4.Append(unhideWhenUsed544);
            style4.Append(rsid649);
            style4.Append(styleParagraphProperties353);

            // Style
            Style style5 = new Style() { Type = StyleValues.Character, StyleId = "Hyperlink" };
            StyleName styleName1991 = new StyleName() { Val = "Hyperlink" };
            // A character style applies to runs rather than paragraphs, so it carries only run
            // properties and is based on the default paragraph font instead of Normal.
            BasedOn basedOn1888 = new BasedOn() { Val = "DefaultParagraphFont" };
            UIPriority uIPriority576 = new UIPriority() { Val = 99 };
            UnhideWhenUsed unhideWhenUsed545 = new UnhideWhenUsed();
            Rsid rsid650 = new Rsid() { Val = "00DA4ABC" };
            StyleRunProperties styleRunProperties534 = new StyleRunProperties();
            // With ThemeColor set, the document theme's hyperlink colour takes precedence over the
            // fixed value 0000FF, which is kept alongside it.
            Color color545 = new Color() { Val = "0000FF", ThemeColor = ThemeColorValues.Hyperlink };
            Underline underline43 = new Underline() { Val = UnderlineValues.Single };

            styleRunProperties534.Append(color545);
            styleRunProperties534.Append(underline43);

            style5.Append(styleName1991);
            style5.Append(basedOn1888);
            style5.Append(uIPriority576);
            style5.Append(unhideWhenUsed545);
            style5.Append(rsid650);
            style5.Append(styleRunProperties534);

            // Style
            Style style6 = new Style() { Type = StyleValues.Paragraph, StyleId = "WW-ListParagraph" };
            StyleName styleName1992 = new StyleName() { Val = "List Paragraph" };
            BasedOn basedOn1889 = new BasedOn() { Val = "Normal" };
            // This paragraph style and the character style WW-Hyperlink built below each link to
            // the other, so Word treats them as one linked pair. Renaming either id means changing
            // both LinkedStyle values.
            LinkedStyle linkedStyle151 = new LinkedStyle() { Val = "WW-Hyperlink" };
            UIPriority uIPriority577 = new UIPriority() { Val = 99 };
            SemiHidden semiHidden359 = new SemiHidden();
            UnhideWhenUsed unhideWhenUsed546 = new UnhideWhenUsed();
            Rsid rsid651 = new Rsid() { Val = "00DA4ABC" };
            StyleParagraphProperties styleParagraphProperties354 = new StyleParagraphProperties();
            // After is not a literal: it comes from StringResolver.ResolveString, so its value is
            // only known at run time. Line = "360" with the Auto rule is counted in 240ths of a
            // line, giving 1.5 line spacing.
            SpacingBetweenLines spacingBetweenLines356 = new SpacingBetweenLines() { After = StringResolver.ResolveString(2095577635), Line = "360", LineRule = LineSpacingRuleValues.Auto };

            styleParagraphProperties354.Append(spacingBetweenLines356);

            StyleRunProperties styleRunProperties535 = new StyleRunProperties();
            // Courier New is set for ASCII, high ANSI and complex script text. East Asian text
            // keeps whatever font it inherits from Normal.
            RunFonts runFonts112 = new RunFonts() { Ascii = "Courier New", HighAnsi = "Courier New", ComplexScript = "Courier New" };
            // Sizes are in half-points, so "16" is 8 pt for both regular and complex script text.
            FontSize fontSize227 = new FontSize() { Val = "16" };
            FontSizeComplexScript fontSizeComplexScript214 = new FontSizeComplexScript() { Val = "16" };

            styleRunProperties535.Append(runFonts112);
            styleRunProperties535.Append(fontSize227);
            styleRunProperties535.Append(fontSizeComplexScript214);

            style6.Append(styleName1992);
            style6.Append(basedOn1889);
            style6.Append(linkedStyle151);
            style6.Append(uIPriority577);
            style6.Append(semiHidden359);
            style6.Append(unhideWhenUsed546);
            style6.Append(rsid651);
            style6.Append(styleParagraphProperties354);
            style6.Append(styleRunProperties535);

            // Style
            Style style7 = new Style() { Type = StyleValues.Character, StyleId = "WW-Hyperlink", CustomStyle = true };
            StyleName styleName1993 = new StyleName() { Val = "WW-Hyperlink" };
            BasedOn basedOn1890 = new BasedOn() { Val = "DefaultParagraphFont" };
            LinkedStyle linkedStyle152 = new LinkedStyle() { Val = "WW-ListParagraph" };
            UIPriority uIPriority578 = new UIPriority() { Val = 99 };
            SemiHidden semiHidden360 = new SemiHidden();
            Rsid rsid652 = new Rsid() { Val = "00DA4ABC" };
            StyleRunProperties styleRunProperties536 = new StyleRunProperties();
            RunFonts runFonts113 = new RunFonts() { Ascii = "Courier New", HighAnsi = "Courier New", ComplexScript = "Courier New" };
            FontSize fontSize228 = new FontSize() { Val = "16" };
            FontSizeComplexScript fontSizeComplexScript215 = new FontSizeComplexScript() { Val = "16" };

            styleRunProperties536.Append(runFonts113);
            styleRunProperties536.Append(fontSize228);
            styleRunProperties536.Append(fontSizeComplexScript215);

            style7.Append(styleName1993);
            style7.Append(basedOn1890);
            style7.Append(linkedStyle152);
            style7.Append(uIPriority578);
            style7.Append(semiHidden360);
            style7.Append(rsid652);
            style7.Append(styleRunProperties536);

            // Appending only here, after every style object is built, leaves the styles element
            // untouched if constructing any of them throws.
            styles.Append(style1);
            styles.Append(style2);
            styles.Append(style3);
            styles.Append(style4);
            styles.Append(style5);
            styles.Append(style6);
            styles.Append(style7);
        }
    }
}
