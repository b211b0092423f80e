namespace DocumenterDocx
{
    internal static class Constants
    {
        /// <summary>
        /// The API folder of the documentation directory: the base of the images' addresses,
        /// and pages under it are left out of the Word document.
        /// </summary>
        public const string API = @"\API\";
    }
}
