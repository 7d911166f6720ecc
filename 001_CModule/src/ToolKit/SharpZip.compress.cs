using System;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;

namespace ToolKit
{
    public static partial class SharpZip
    {
        /// <summary>
        /// Writes a zip archive <paramref name="zipFile"/> (replacing it) holding the one file
        /// <paramref name="sourceFile"/> under its own name, encrypted when a password is given.
        /// With <paramref name="deleteSource"/> the file is deleted once archived. False, with the
        /// reason in <paramref name="error"/>, when it fails.
        /// </summary>
        public static bool CompressFileToZip(string sourceFile, string zipFile, ref string error, string password, bool deleteSource)
        {
            try
            {
                string folder = Path.GetDirectoryName(Path.GetFullPath(zipFile));
                if (!string.IsNullOrEmpty(folder))
                    Directory.CreateDirectory(folder);
                using (var zip = new ZipOutputStream(File.Create(zipFile)))
                {
                    zip.SetLevel(9);
                    if (!string.IsNullOrEmpty(password))
                        zip.Password = password;
                    var info = new FileInfo(sourceFile);
                    var entry = new ZipEntry(ZipEntry.CleanName(info.Name)) { DateTime = info.LastWriteTime, Size = info.Length };
                    if (!string.IsNullOrEmpty(password))
                        entry.AESKeySize = 256;
                    zip.PutNextEntry(entry);
                    using (FileStream input = info.OpenRead())
                        input.CopyTo(zip);
                    zip.CloseEntry();
                }
                if (deleteSource)
                    File.Delete(sourceFile);
                return true;
            }
            catch (Exception ex)
            {
                error = string.Format("Ex[CompressFileToZip]: {0}", ex.Message);
                return false;
            }
        }
    }
}
