namespace DocumenterTypes
{
    /// <summary>
    /// The output a documentation run writes. The options dialog names the plain HTML output
    /// Customized and the Word output DocX; they are the same outputs as Html and Docx.
    /// </summary>
    public enum DocumentationType
    {
        Html,
        Customized = Html,
        Chm,
        Docx,
        DocX = Docx
    }
}
