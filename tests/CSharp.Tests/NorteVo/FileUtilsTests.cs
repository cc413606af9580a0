using System;
using System.IO;
using NorteVo;
using Xunit;

namespace CSharp.Tests.NorteVoTests
{
    public class FileUtilsTests : IDisposable
    {
        private readonly string mRoot = Path.Combine(Path.GetTempPath(), "fileutils-" + Guid.NewGuid().ToString("N"));

        public FileUtilsTests()
        {
            Directory.CreateDirectory(Path.Combine(mRoot, "src", "sub", "deep"));
            File.WriteAllText(Path.Combine(mRoot, "src", "a.txt"), "A");
            File.WriteAllText(Path.Combine(mRoot, "src", "sub", "deep", "b.txt"), "B");
        }

        public void Dispose()
        {
            if (Directory.Exists(mRoot)) Directory.Delete(mRoot, true);
        }

        private string P(params string[] pParts)
        {
            return Path.Combine(mRoot, Path.Combine(pParts));
        }

        [Fact]
        public void CopyDirectoryCopiesTheWholeTree()
        {
            FileUtils.CopyDirectory(P("src"), P("dst"));

            Assert.Equal("A", File.ReadAllText(P("dst", "a.txt")));
            Assert.Equal("B", File.ReadAllText(P("dst", "sub", "deep", "b.txt")));
            Assert.True(File.Exists(P("src", "a.txt")));
        }

        [Fact]
        public void CopyOntoAnExistingFileFailsUnlessOverwriting()
        {
            Directory.CreateDirectory(P("dst"));
            File.WriteAllText(P("dst", "a.txt"), "old");

            Assert.False(FileUtils.CopyDirectory(P("src"), P("dst"), false));
            Assert.False(FileUtils.CopyDirectory(P("src"), P("dst")));
            Assert.Equal("old", File.ReadAllText(P("dst", "a.txt")));

            Assert.True(FileUtils.CopyDirectory(P("src"), P("dst"), true));
            Assert.Equal("A", File.ReadAllText(P("dst", "a.txt")));
            Assert.Equal("B", File.ReadAllText(P("dst", "sub", "deep", "b.txt")));
        }

        [Fact]
        public void MoveDirectoryMovesTheFolder()
        {
            FileUtils.MoveDirectory(P("src"), P("moved"));

            Assert.False(Directory.Exists(P("src")));
            Assert.Equal("B", File.ReadAllText(P("moved", "sub", "deep", "b.txt")));
        }

        [Fact]
        public void MoveOntoAnExistingFolderMergesThenRemovesTheSource()
        {
            Directory.CreateDirectory(P("dst"));
            File.WriteAllText(P("dst", "keep.txt"), "K");
            File.WriteAllText(P("dst", "a.txt"), "old");

            FileUtils.MoveDirectory(P("src"), P("dst"));

            Assert.False(Directory.Exists(P("src")));
            Assert.Equal("K", File.ReadAllText(P("dst", "keep.txt")));
            Assert.Equal("A", File.ReadAllText(P("dst", "a.txt")));
            Assert.Equal("B", File.ReadAllText(P("dst", "sub", "deep", "b.txt")));
        }

        [Fact]
        public void MoveToTheSamePathInOtherCaseLeavesTheFolder()
        {
            FileUtils.MoveDirectory(P("src"), P("src").ToUpper() + " ");

            Assert.True(File.Exists(P("src", "a.txt")));
        }

        [Fact]
        public void MakeValidFileNameDropsCharactersTheFileSystemRejects()
        {
            string name = "Invoice 12/2024\0 <ACME>.pdf";
            string valid = FileUtils.MakeValidFileName(name);

            Assert.Equal(-1, valid.IndexOfAny(Path.GetInvalidFileNameChars()));
            Assert.StartsWith("Invoice 122024", valid);
            Assert.EndsWith(".pdf", valid);
            File.WriteAllText(Path.Combine(mRoot, valid), "x");
        }

        [Fact]
        public void FileReadsIntoBytesAndBase64()
        {
            byte[] bytes = new byte[200000];
            new Random(7).NextBytes(bytes);
            File.WriteAllBytes(P("blob.bin"), bytes);
            File.WriteAllBytes(P("empty.bin"), new byte[0]);

            Assert.Equal(bytes, FileUtils.ReadFileIntoBytes(P("blob.bin")));
            Assert.Equal(Convert.ToBase64String(bytes), FileUtils.ToBase64String(P("blob.bin")));
            Assert.Equal("", FileUtils.ToBase64String(P("empty.bin")));
            Assert.Throws<FileNotFoundException>(() => FileUtils.ReadFileIntoBytes(P("none.bin")));
        }
    }
}
