namespace DevExpress.XtraReports.Design.NetCore {
    using System;

    /// <summary>
    /// Provides services that allow you to perform basic file-related operations in design-mode.
    /// </summary>
    public interface IFileProxy {
        /// <summary>
        /// Returns a <see cref="Boolean"/> value indicating whether the file with the specified name exists in the specified directory.
        /// </summary>
        /// <param name="directory">A path to the directory in which to search the file.</param>
        /// <param name="fileName">A string value specifying a file's name.</param>
        /// <returns>True, if a file with the specified name exists in the specified directory; otherwise, false.</returns>
        bool FileExists(string directory, string fileName);
        /// <summary>
        /// Returns a <see cref="Byte"/> array that represents the content of the file located by the specified path.
        /// </summary>
        /// <param name="directory">A path to the directory in which the file is located.</param>
        /// <param name="fileName">A string value specifying a file's name.</param>
        /// <returns>A <see cref="Byte"/> array, that represents the file's content.</returns>
        byte[] GetContent(string directory, string fileName);
    }
}
