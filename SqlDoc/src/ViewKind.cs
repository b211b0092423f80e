/// <summary>
/// The page the main window shows. The server page is not the first member, so that the window's
/// first Connect finds no page shown yet and adds it.
/// </summary>
internal enum ViewKind
{
    ObjectSelection,
    ObjectTree,
    DocumenterOptions,
    ConnectionSettings,
    ServerConnection
}
