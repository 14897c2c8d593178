/*
 * Two language options: English (0) or the Revit language (1).
 */
namespace SyroRen
{
    public enum DatabaseLanguage
    {
        English = 0,
        RevitLanguage = 1
    }
}
