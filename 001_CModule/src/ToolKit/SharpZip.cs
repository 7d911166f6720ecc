using ICSharpCode.SharpZipLib.Zip;

namespace ToolKit
{
    /// <summary>
    /// Zip helpers on SharpZipLib.
    /// </summary>
    public static partial class SharpZip
    {
        /// <summary>
        /// Extracts every entry of the archive into <paramref name="outFolder"/>, keeping the folders.
        /// </summary>
        public static void ExtractZipFile(string archiveFilenameIn, string password, string outFolder)
        {
            new FastZip { Password = string.IsNullOrEmpty(password) ? null : password }
                .ExtractZip(archiveFilenameIn, outFolder, null);
        }
    }
}
