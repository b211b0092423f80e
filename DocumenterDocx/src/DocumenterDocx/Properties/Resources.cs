namespace DocumenterDocx.Properties
{
    /// <summary>
    /// The message texts of the Word conversion's errors (headers and messages of the
    /// SqlDocExceptions that DocumenterDocx and Converter log).
    /// </summary>
    internal static class Resources
    {
        public const string ResourceErrorMessage = "Word document conversion error";
        public const string DocumenterDocx_DocumenterDocx_NetDTSTasks = "The HTML pages could not be converted into a Word document.";
        public const string Txt_ParseException = "An HTML page could not be converted.";
        public const string Txt_ReplacePathException = "A link path could not be resolved.";
        public const string Txt_AddBodyActionException = "The body of a page could not be added.";
        public const string Txt_AddTableActionException = "A table could not be added.";
        public const string Txt_AddImageActionException = "An image could not be added.";
        public const string Txt_AddLiActionException = "A list item could not be added.";
        public const string Txt_AddOrderedListActionException = "An ordered list could not be added.";
        public const string Txt_AddLinkActionException = "A link could not be added.";
        public const string Txt_AddBlockParagraphActionException = "A block paragraph could not be added.";
        public const string Txt_AddParagraphActionException = "A paragraph could not be added.";
        public const string Txt_AddSpanActionException = "A span could not be added.";
        public const string Txt_AddFontActionException = "A font element could not be added.";
        public const string Txt_AddHeadingsActionException = "A heading could not be added.";
        public const string Txt_AddElementContentActionException = "The content of a table cell could not be added.";
        public const string Txt_AddElementContentWithoutTagActionException = "The content of a table section could not be added.";
        public const string Txt_AddTRActionException = "A table row could not be added.";
        public const string Txt_FillListPartsException = "An element could not be added to the page.";
        public const string Txt_AddTableParagraphException = "A table could not be added to the page.";
    }

    /// <summary>
    /// The headers of the errors that end the Word conversion.
    /// </summary>
    internal static class Exceptions
    {
        public const string DocumenterDocx_DocumenterDocx_Failed = "Creating the Word document failed";
    }
}
