/*
 * Helpers for moving and copying directory trees, stripping characters that are not allowed in
 * file names, and reading a whole file into a byte array or a Base64 string. MoveDirectory first
 * tries a direct move and, on an IOException, falls back to the recursive CopyDirectory with
 * overwrite, deleting the source only after a fully successful copy. CopyDirectory reports failure
 * by returning false rather than throwing.
 */
using Microsoft.WindowsAPICodePack.Shell;
using System;
using System.Collections.Generic;
using System.Data.Sql;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Point = System.Drawing.Point;

namespace NorteVo
{
    public class FileUtils
    {
        public static void MoveDirectory(string sourcePath, string destinationPath)
        {
            // Trimmed, case-insensitive comparison: "C:\Data " and "c:\data" count as the same
            // path, and nothing is done.
            if (sourcePath.Trim().ToUpper() == destinationPath.Trim().ToUpper())
            {
                return;
            }
            try
            {
                Directory.Move(sourcePath, destinationPath);
            }
            catch(IOException e)
            {

                // Rethrows the original IOException if the copy fails; files copied before the
                // failure stay in the target.
                if (CopyDirectory(sourcePath, destinationPath, true))
                {
                    Directory.Delete(sourcePath, true);
                }
                else
                {
                    throw;
                }
            }
        }

        /// <summary>
        /// Without overwrite, a file that already exists in the target makes CopyTo throw, so the
        /// copy returns false.
        /// </summary>
        public static bool CopyDirectory(string Source, string Target)
        {
            return CopyDirectory(Source, Target, false);
        }
        public static bool CopyDirectory(string Source, string Target, bool Overwrite)
        {
            DirectoryInfo sourceDirectory = new DirectoryInfo( Source);
            foreach (System.IO.FileInfo fi in sourceDirectory.GetFiles())
            {
                // The target is created only once a file is found here or by the subdirectory loop
                // below, so an empty source creates no target.
                if (!System.IO.Directory.Exists(Target))
                {
                    System.IO.Directory.CreateDirectory(Target);
                }
                try
                {
                    fi.CopyTo(System.IO.Path.Combine(Target, fi.Name), Overwrite);
                }
                catch
                {
                    // Stops at the first file that cannot be copied.
                    return false;
                }
                // Lets the Windows Forms message loop run between files so the UI keeps responding
                // during long copies.
                Application.DoEvents();
            }
            foreach (System.IO.DirectoryInfo di in sourceDirectory.GetDirectories())
            {
                string DirName = System.IO.Path.Combine(Target, di.Name);
                try
                {
                    System.IO.Directory.CreateDirectory(DirName);
                }
                catch
                {
                    return false;
                }
                // Depth-first recursion; a failure anywhere below stops the whole copy with false.
                if (!CopyDirectory(di.FullName, DirName, Overwrite)) return false;
            }
            return true;
        }

        /// <summary>
        /// Invalid characters are removed, not replaced: on Windows "a/b:c" becomes "abc", and a
        /// name made only of invalid characters becomes empty.
        /// </summary>
        public static string MakeValidFileName(string name)
        {
            var sb = new System.Text.StringBuilder();

            var invalids = System.IO.Path.GetInvalidFileNameChars();
            foreach (char c in name)
            {
                if (!invalids.Contains(c)) { sb.Append(c);  }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Loads the whole file into memory before encoding.
        /// </summary>
        public static string ToBase64String(string fullFilename)
        {
            return Convert.ToBase64String(FileUtils.ReadFileIntoBytes(fullFilename));
        }

        public static byte[] ReadFileIntoBytes(string fullFilename)
        {
            byte[] bytes = null;

            // Open file for reading
            using (System.IO.FileStream fileStream =
                new System.IO.FileStream(fullFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read))
            {
                // get total byte length of the file
                bytes = new byte[fileStream.Length];
                int bytesToRead = (int)fileStream.Length;
                int bytesRead = 0;

                // read entire file into buffer
                while (bytesToRead > 0)
                {
                    // Read may return fewer bytes than asked, so the loop resumes at the current
                    // offset: if the first call returns 4,096 of 10,000 bytes, the next asks for
                    // 5,904 starting at 4,096.
                    int n = fileStream.Read(bytes, bytesRead, bytesToRead);
                    // A zero return means end of stream; any bytes not yet filled stay zero.
                    if (n == 0)
                    {
                        break;
                    }

                    bytesRead += n;
                    bytesToRead -= n;
                }
                bytesToRead = bytes.Length;
            }

            return bytes;
        }
       



    }
}
