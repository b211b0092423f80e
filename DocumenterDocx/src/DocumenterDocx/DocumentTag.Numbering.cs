/*
 * Builds the list (numbering) definitions for a Word document and stores them as the root of the
 * given numbering part. It creates one bulleted abstract definition with nine levels, then one
 * concrete list instance that points at it. Every attribute value, namespace prefix and URI is
 * fetched from StringResolver.ResolveString by a numeric key, so the literal text is not visible
 * here. The nine levels follow a three-level cycle: levels 0/3/6, 1/4/7 and 2/5/8 reuse the same
 * keys for bullet text, template code and font, and differ only in left indent and the Tentative
 * flag.
 */
namespace DocumenterDocx {
  using DocumentFormat.OpenXml;
  using DocumentFormat.OpenXml.Packaging;
  using DocumentFormat.OpenXml.Wordprocessing;
  public sealed partial class DocumentTag {
    /// <summary>
    /// Fills the caller's NumberingDefinitionsPart with a complete Numbering tree and returns
    /// nothing. The caller owns the part. Paragraphs that should show these bullets must refer to
    /// numbering instance 1, created at the end. Each call builds a fresh tree and replaces the
    /// part's root, so repeated calls do not add extra lists.
    /// </summary>
    private void BuildNumberingDefinitions(NumberingDefinitionsPart part) {
      // The markup-compatibility Ignorable attribute names namespace prefixes that a consumer may
      // skip if it does not understand them. Those prefixes must also be declared on this element,
      // which the declarations below do.
      Numbering numbering = new Numbering() {MCAttributes = new MarkupCompatibilityAttributes() {Ignorable = StringResolver.ResolveString(2095578992)}};
      // Each call pairs a prefix key with a namespace URI key. Removing a declaration whose prefix
      // appears in the Ignorable list, or in any element added later, would leave that prefix
      // unbound in the saved XML.
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095578977), StringResolver.ResolveString(2095578907));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095577185), StringResolver.ResolveString(2095577112));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095577562), StringResolver.ResolveString(2095577554));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095577612), StringResolver.ResolveString(2095577568));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095577434), StringResolver.ResolveString(2095577426));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095577365), StringResolver.ResolveString(2095577357));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095578322), StringResolver.ResolveString(2095578319));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095578297), StringResolver.ResolveString(2095578288));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095577377), StringResolver.ResolveString(2095578843));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095578871), StringResolver.ResolveString(2095578863));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095577207), StringResolver.ResolveString(2095578784));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095578223), StringResolver.ResolveString(2095578137));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095578577), StringResolver.ResolveString(2095578571));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095578497), StringResolver.ResolveString(2095578555));
      numbering.AddNamespaceDeclaration(StringResolver.ResolveString(2095578436), StringResolver.ResolveString(2095578494));
      // The abstract definition holds the level formatting. AbstractNumberId 0 is the value the
      // instance's AbstractNumId refers to, so changing one of them means changing the other.
      AbstractNum abstractNum = new AbstractNum() {AbstractNumberId = 0};
      // The nsid value identifies this abstract definition. Word uses it to tell list definitions
      // apart when content is merged.
      Nsid nsid = new Nsid() {Val = StringResolver.ResolveString(2095568878)};
      // HybridMultilevel is the multi-level type Word writes for lists whose levels are defined
      // one by one, as done below.
      MultiLevelType multiLevelType = new MultiLevelType() {Val = MultiLevelValues.HybridMultilevel};
      // The template code for the whole definition. Each level also gets its own template code
      // from one of three keys.
      TemplateCode templateCode = new TemplateCode() {Val = StringResolver.ResolveString(2095568799)};

      // Level 0 is the top list level. The opening block of Level, start, format, text,
      // justification, indentation and symbol font repeats for every level down to level 8.
      Level level0 = new Level() {LevelIndex = 0, TemplateCode = StringResolver.ResolveString(2095568780)};
      // The start value is 1 on every level. For bullet formats no number is shown, so it only
      // matters if the format is later changed to a numbered style.
      StartNumberingValue level0Start = new StartNumberingValue() {Val = 1};
      // With the bullet format, the level text is shown as a literal symbol rather than a
      // numbering pattern.
      NumberingFormat level0Format = new NumberingFormat() {Val = NumberFormatValues.Bullet};
      // The bullet character comes from this key. Levels 3 and 6 reuse the same key, so they show
      // the same symbol as level 0.
      LevelText level0Text = new LevelText() {Val = StringResolver.ResolveString(2095568829)};
      LevelJustification level0Justification = new LevelJustification() {Val = LevelJustificationValues.Left};
      PreviousParagraphProperties level0ParagraphProperties = new PreviousParagraphProperties();
      // Indentation values are in twentieths of a point. Left sets the text indent and Hanging
      // pulls the first line back by the given amount, which puts the bullet in the hanging space.
      // Every level shares the Hanging key and has its own Left key.
      Indentation level0Indentation = new Indentation() {Left = StringResolver.ResolveString(2095574477), Hanging = StringResolver.ResolveString(2095568821)};
      level0ParagraphProperties.Append(level0Indentation);
      // These run properties apply only to the bullet symbol, not to the paragraph text. The font
      // set here chooses the glyph used to draw the bullet.
      NumberingSymbolRunProperties level0SymbolProperties = new NumberingSymbolRunProperties();
      // Ascii and HighAnsi name the same font key, so the bullet renders in one font whatever
      // range its character falls in.
      RunFonts level0Fonts = new RunFonts() {Hint = FontTypeHintValues.Default, Ascii = StringResolver.ResolveString(2095568815), HighAnsi = StringResolver.ResolveString(2095568815)};
      level0SymbolProperties.Append(level0Fonts);
      // Child order follows the WordprocessingML schema sequence for a level: start, format, text,
      // justification, paragraph properties, run properties. The SDK's Append does not reorder
      // elements, so a different order can make Word reject the file.
      level0.Append(level0Start);
      level0.Append(level0Format);
      level0.Append(level0Text);
      level0.Append(level0Justification);
      level0.Append(level0ParagraphProperties);
      level0.Append(level0SymbolProperties);

      // Level 1 uses its own template code, bullet text and font keys, which levels 4 and 7
      // repeat.
      Level level1 = new Level() {LevelIndex = 1, TemplateCode = StringResolver.ResolveString(2095568730)};
      StartNumberingValue level1Start = new StartNumberingValue() {Val = 1};
      NumberingFormat level1Format = new NumberingFormat() {Val = NumberFormatValues.Bullet};
      // This bullet text key is the same number used as a prefix key in the namespace
      // declarations. Levels 4 and 7 reuse it.
      LevelText level1Text = new LevelText() {Val = StringResolver.ResolveString(2095577562)};
      LevelJustification level1Justification = new LevelJustification() {Val = LevelJustificationValues.Left};
      PreviousParagraphProperties level1ParagraphProperties = new PreviousParagraphProperties();
      // The Left indent key differs from level 0, so each deeper level sits further in. The
      // hanging amount stays the same.
      Indentation level1Indentation = new Indentation() {Left = StringResolver.ResolveString(2095568715), Hanging = StringResolver.ResolveString(2095568821)};
      level1ParagraphProperties.Append(level1Indentation);
      NumberingSymbolRunProperties level1SymbolProperties = new NumberingSymbolRunProperties();
      // Unlike levels 0 and 2, this font also sets ComplexScript, so the bullet keeps the same
      // font for complex-script text. Levels 4 and 7 do the same.
      RunFonts level1Fonts = new RunFonts() {Hint = FontTypeHintValues.Default, Ascii = StringResolver.ResolveString(2095568708), HighAnsi = StringResolver.ResolveString(2095568708), ComplexScript = StringResolver.ResolveString(2095568708)};
      level1SymbolProperties.Append(level1Fonts);
      level1.Append(level1Start);
      level1.Append(level1Format);
      level1.Append(level1Text);
      level1.Append(level1Justification);
      level1.Append(level1ParagraphProperties);
      level1.Append(level1SymbolProperties);

      // Level 2 completes the three-level cycle. Levels 5 and 8 copy its template code, bullet
      // text and font keys.
      Level level2 = new Level() {LevelIndex = 2, TemplateCode = StringResolver.ResolveString(2095568758)};
      StartNumberingValue level2Start = new StartNumberingValue() {Val = 1};
      NumberingFormat level2Format = new NumberingFormat() {Val = NumberFormatValues.Bullet};
      LevelText level2Text = new LevelText() {Val = StringResolver.ResolveString(2095568743)};
      LevelJustification level2Justification = new LevelJustification() {Val = LevelJustificationValues.Left};
      PreviousParagraphProperties level2ParagraphProperties = new PreviousParagraphProperties();
      Indentation level2Indentation = new Indentation() {Left = StringResolver.ResolveString(2095568671), Hanging = StringResolver.ResolveString(2095568821)};
      level2ParagraphProperties.Append(level2Indentation);
      NumberingSymbolRunProperties level2SymbolProperties = new NumberingSymbolRunProperties();
      RunFonts level2Fonts = new RunFonts() {Hint = FontTypeHintValues.Default, Ascii = StringResolver.ResolveString(2095568648), HighAnsi = StringResolver.ResolveString(2095568648)};
      level2SymbolProperties.Append(level2Fonts);
      level2.Append(level2Start);
      level2.Append(level2Format);
      level2.Append(level2Text);
      level2.Append(level2Justification);
      level2.Append(level2ParagraphProperties);
      level2.Append(level2SymbolProperties);

      // Levels 3 through 8 are marked Tentative. In WordprocessingML this flags a level as defined
      // but not yet used by the content, which lets an editor regenerate it. Apart from that flag
      // and its Left indent key, level 3 matches level 0.
      Level level3 = new Level() {LevelIndex = 3, TemplateCode = StringResolver.ResolveString(2095568780), Tentative = true};
      StartNumberingValue level3Start = new StartNumberingValue() {Val = 1};
      NumberingFormat level3Format = new NumberingFormat() {Val = NumberFormatValues.Bullet};
      LevelText level3Text = new LevelText() {Val = StringResolver.ResolveString(2095568829)};
      LevelJustification level3Justification = new LevelJustification() {Val = LevelJustificationValues.Left};
      PreviousParagraphProperties level3ParagraphProperties = new PreviousParagraphProperties();
      // Only this Left key separates level 3's layout from level 0, which makes the indentation
      // visibly deeper.
      Indentation level3Indentation = new Indentation() {Left = StringResolver.ResolveString(2095568696), Hanging = StringResolver.ResolveString(2095568821)};
      level3ParagraphProperties.Append(level3Indentation);
      NumberingSymbolRunProperties level3SymbolProperties = new NumberingSymbolRunProperties();
      RunFonts level3Fonts = new RunFonts() {Hint = FontTypeHintValues.Default, Ascii = StringResolver.ResolveString(2095568815), HighAnsi = StringResolver.ResolveString(2095568815)};
      level3SymbolProperties.Append(level3Fonts);
      level3.Append(level3Start);
      level3.Append(level3Format);
      level3.Append(level3Text);
      level3.Append(level3Justification);
      level3.Append(level3ParagraphProperties);
      level3.Append(level3SymbolProperties);

      // Level 4 repeats level 1's keys, including the ComplexScript font, with its own Left indent
      // key and the Tentative flag.
      Level level4 = new Level() {LevelIndex = 4, TemplateCode = StringResolver.ResolveString(2095568730), Tentative = true};
      StartNumberingValue level4Start = new StartNumberingValue() {Val = 1};
      NumberingFormat level4Format = new NumberingFormat() {Val = NumberFormatValues.Bullet};
      LevelText level4Text = new LevelText() {Val = StringResolver.ResolveString(2095577562)};
      LevelJustification level4Justification = new LevelJustification() {Val = LevelJustificationValues.Left};
      PreviousParagraphProperties level4ParagraphProperties = new PreviousParagraphProperties();
      Indentation level4Indentation = new Indentation() {Left = StringResolver.ResolveString(2095568693), Hanging = StringResolver.ResolveString(2095568821)};
      level4ParagraphProperties.Append(level4Indentation);
      NumberingSymbolRunProperties level4SymbolProperties = new NumberingSymbolRunProperties();
      RunFonts level4Fonts = new RunFonts() {Hint = FontTypeHintValues.Default, Ascii = StringResolver.ResolveString(2095568708), HighAnsi = StringResolver.ResolveString(2095568708), ComplexScript = StringResolver.ResolveString(2095568708)};
      level4SymbolProperties.Append(level4Fonts);
      level4.Append(level4Start);
      level4.Append(level4Format);
      level4.Append(level4Text);
      level4.Append(level4Justification);
      level4.Append(level4ParagraphProperties);
      level4.Append(level4SymbolProperties);

      // Level 5 repeats level 2's keys, with its own Left indent key and the Tentative flag.
      Level level5 = new Level() {LevelIndex = 5, TemplateCode = StringResolver.ResolveString(2095568758), Tentative = true};
      StartNumberingValue level5Start = new StartNumberingValue() {Val = 1};
      NumberingFormat level5Format = new NumberingFormat() {Val = NumberFormatValues.Bullet};
      LevelText level5Text = new LevelText() {Val = StringResolver.ResolveString(2095568743)};
      LevelJustification level5Justification = new LevelJustification() {Val = LevelJustificationValues.Left};
      PreviousParagraphProperties level5ParagraphProperties = new PreviousParagraphProperties();
      Indentation level5Indentation = new Indentation() {Left = StringResolver.ResolveString(2095568686), Hanging = StringResolver.ResolveString(2095568821)};
      level5ParagraphProperties.Append(level5Indentation);
      NumberingSymbolRunProperties level5SymbolProperties = new NumberingSymbolRunProperties();
      RunFonts level5Fonts = new RunFonts() {Hint = FontTypeHintValues.Default, Ascii = StringResolver.ResolveString(2095568648), HighAnsi = StringResolver.ResolveString(2095568648)};
      level5SymbolProperties.Append(level5Fonts);
      level5.Append(level5Start);
      level5.Append(level5Format);
      level5.Append(level5Text);
      level5.Append(level5Justification);
      level5.Append(level5ParagraphProperties);
      level5.Append(level5SymbolProperties);

      // Level 6 starts the third pass of the cycle and matches levels 0 and 3 except for its Left
      // indent key.
      Level level6 = new Level() {LevelIndex = 6, TemplateCode = StringResolver.ResolveString(2095568780), Tentative = true};
      StartNumberingValue level6Start = new StartNumberingValue() {Val = 1};
      NumberingFormat level6Format = new NumberingFormat() {Val = NumberFormatValues.Bullet};
      LevelText level6Text = new LevelText() {Val = StringResolver.ResolveString(2095568829)};
      LevelJustification level6Justification = new LevelJustification() {Val = LevelJustificationValues.Left};
      PreviousParagraphProperties level6ParagraphProperties = new PreviousParagraphProperties();
      Indentation level6Indentation = new Indentation() {Left = StringResolver.ResolveString(2095568091), Hanging = StringResolver.ResolveString(2095568821)};
      level6ParagraphProperties.Append(level6Indentation);
      NumberingSymbolRunProperties level6SymbolProperties = new NumberingSymbolRunProperties();
      RunFonts level6Fonts = new RunFonts() {Hint = FontTypeHintValues.Default, Ascii = StringResolver.ResolveString(2095568815), HighAnsi = StringResolver.ResolveString(2095568815)};
      level6SymbolProperties.Append(level6Fonts);
      level6.Append(level6Start);
      level6.Append(level6Format);
      level6.Append(level6Text);
      level6.Append(level6Justification);
      level6.Append(level6ParagraphProperties);
      level6.Append(level6SymbolProperties);

      // Level 7 matches levels 1 and 4 except for its Left indent key.
      Level level7 = new Level() {LevelIndex = 7, TemplateCode = StringResolver.ResolveString(2095568730), Tentative = true};
      StartNumberingValue level7Start = new StartNumberingValue() {Val = 1};
      NumberingFormat level7Format = new NumberingFormat() {Val = NumberFormatValues.Bullet};
      LevelText level7Text = new LevelText() {Val = StringResolver.ResolveString(2095577562)};
      LevelJustification level7Justification = new LevelJustification() {Val = LevelJustificationValues.Left};
      PreviousParagraphProperties level7ParagraphProperties = new PreviousParagraphProperties();
      Indentation level7Indentation = new Indentation() {Left = StringResolver.ResolveString(2095568084), Hanging = StringResolver.ResolveString(2095568821)};
      level7ParagraphProperties.Append(level7Indentation);
      NumberingSymbolRunProperties level7SymbolProperties = new NumberingSymbolRunProperties();
      RunFonts level7Fonts = new RunFonts() {Hint = FontTypeHintValues.Default, Ascii = StringResolver.ResolveString(2095568708), HighAnsi = StringResolver.ResolveString(2095568708), ComplexScript = StringResolver.ResolveString(2095568708)};
      level7SymbolProperties.Append(level7Fonts);
      level7.Append(level7Start);
      level7.Append(level7Format);
      level7.Append(level7Text);
      level7.Append(level7Justification);
      level7.Append(level7ParagraphProperties);
      level7.Append(level7SymbolProperties);

      // Level 8 is the ninth and deepest level. Level indexes in WordprocessingML run from 0 to 8,
      // so no further level can be added.
      Level level8 = new Level() {LevelIndex = 8, TemplateCode = StringResolver.ResolveString(2095568758), Tentative = true};
      StartNumberingValue level8Start = new StartNumberingValue() {Val = 1};
      NumberingFormat level8Format = new NumberingFormat() {Val = NumberFormatValues.Bullet};
      LevelText level8Text = new LevelText() {Val = StringResolver.ResolveString(2095568743)};
      LevelJustification level8Justification = new LevelJustification() {Val = LevelJustificationValues.Left};
      PreviousParagraphProperties level8ParagraphProperties = new PreviousParagraphProperties();
      // The last per-level Left indent key. All nine levels use distinct Left keys but one shared
      // Hanging key.
      Indentation level8Indentation = new Indentation() {Left = StringResolver.ResolveString(2095568065), Hanging = StringResolver.ResolveString(2095568821)};
      level8ParagraphProperties.Append(level8Indentation);
      NumberingSymbolRunProperties level8SymbolProperties = new NumberingSymbolRunProperties();
      RunFonts level8Fonts = new RunFonts() {Hint = FontTypeHintValues.Default, Ascii = StringResolver.ResolveString(2095568648), HighAnsi = StringResolver.ResolveString(2095568648)};
      level8SymbolProperties.Append(level8Fonts);
      level8.Append(level8Start);
      level8.Append(level8Format);
      level8.Append(level8Text);
      level8.Append(level8Justification);
      level8.Append(level8ParagraphProperties);
      level8.Append(level8SymbolProperties);

      // The schema requires nsid, multiLevelType and tmpl to come before the lvl elements, and the
      // levels to follow in index order.
      abstractNum.Append(nsid);
      abstractNum.Append(multiLevelType);
      abstractNum.Append(templateCode);
      abstractNum.Append(level0);
      abstractNum.Append(level1);
      abstractNum.Append(level2);
      abstractNum.Append(level3);
      abstractNum.Append(level4);
      abstractNum.Append(level5);
      abstractNum.Append(level6);
      abstractNum.Append(level7);
      abstractNum.Append(level8);
      // NumberID 1 is the identifier that paragraph numbering properties must reference to show
      // these bullets.
      NumberingInstance numberingInstance = new NumberingInstance() {NumberID = 1};
      // This links the instance to the abstract definition with AbstractNumberId 0 built above.
      AbstractNumId abstractNumId = new AbstractNumId() {Val = 0};
      numberingInstance.Append(abstractNumId);
      // The schema requires every abstract definition to come before any numbering instance in the
      // numbering root, so this order must be kept.
      numbering.Append(abstractNum);
      numbering.Append(numberingInstance);
      // Setting the part's Numbering replaces whatever root the part had. The tree is written out
      // when the package is saved.
      part.Numbering = numbering;
    }
  }
}
