/*
 * Exercises StreamFactory, FileAndFolderHelpers and MultiFileTextReaderFactory on real files
 * written into a TempFolder. StreamFactory is expected to choose how to open a path from its form:
 * a plain file, .gz, .zip, .encrypted, or a stdout: address that runs a program. The other tests
 * pin down an IOException for missing files and for empty archives, the numbering of cloned files,
 * the expansion of lists, wildcards and folder depth, and the reading of several files as one
 * filtered text stream.
 */
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using AlreLor.InputOutput;
using Xunit;

namespace AlreLor.ApplicationBuildingBlocksCS.Tests
{
    public class StreamTests
    {
        [Fact]
        public void GetStream_OpensPlainGzipZipAndEncryptedFiles()
        {
            using (var tmp = new TempFolder())
            {
                var plain = tmp.File("a.txt", "plain text");
                Assert.Equal("plain text", StreamFactory.ReadAllText(plain));

                var gz = Path.Combine(tmp.Path, "b.log.gz");
                using (var fs = File.Create(gz))
                using (var z = new GZipStream(fs, CompressionMode.Compress))
                {
                    var b = Encoding.UTF8.GetBytes("gzipped");
                    z.Write(b, 0, b.Length);
                }
                // ReadAllText is expected to return the decompressed text, so the .gz file must be
                // recognised and unpacked.
                Assert.Equal("gzipped", StreamFactory.ReadAllText(gz));

                var zip = Path.Combine(tmp.Path, "c.zip");
                using (var fs = File.Create(zip))
                using (var za = new ZipArchive(fs, ZipArchiveMode.Create))
                {
                    using (var w = new StreamWriter(za.CreateEntry("first.txt").Open())) w.Write("first entry");
                    using (var w = new StreamWriter(za.CreateEntry("second.txt").Open())) w.Write("second entry");
                }
                // The archive has two entries, and only the first entry's text is expected back.
                Assert.Equal("first entry", StreamFactory.ReadAllText(zip));

                // AES-256-CBC without padding, key and IV all zeros by default: 32 bytes of text.
                var text = "0123456789abcdef0123456789ABCDEF";
                byte[] cipher;
                using (var aes = Aes.Create())
                {
                    aes.Padding = PaddingMode.None;
                    aes.Key = new byte[32];
                    aes.IV = new byte[16];
                    var bytes = Encoding.ASCII.GetBytes(text);
                    // PaddingMode.None needs the input to fill whole 16-byte blocks; the 32 ASCII
                    // characters make exactly two blocks, so the cipher is 32 bytes as well.
                    cipher = aes.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length);
                }
                var enc = Path.Combine(tmp.Path, "d.txt.encrypted");
                File.WriteAllBytes(enc, cipher);
                Assert.Equal(text, StreamFactory.ReadAllText(enc));

                // A stdout: address reads what the program prints; its query holds the arguments.
                Assert.Equal("two words\n", StreamFactory.ReadAllText("stdout:///bin/echo?two words"));
            }
        }

        [Fact]
        public void GetStream_MissingFileGivesIOExceptionWithCause()
        {
            var ex = Assert.Throws<IOException>(() => StreamFactory.GetStream("/no/such/folder/file.txt"));
            // The IOException is expected to carry the underlying failure as its InnerException.
            Assert.NotNull(ex.InnerException);

            // An archive with no file entry gives no stream, not its own compressed bytes.
            using (var tmp = new TempFolder())
            {
                var zip = Path.Combine(tmp.Path, "folders.zip");
                using (var za = new ZipArchive(File.Create(zip), ZipArchiveMode.Create))
                    za.CreateEntry("logs/");
                Assert.Throws<IOException>(() => StreamFactory.GetStream(zip));
            }
        }

        [Fact]
        public void GetFilePathForClone_NumbersTheCopy()
        {
            using (var tmp = new TempFolder())
            {
                var f = tmp.File("a.txt", "x");
                // CloneFile is expected to create the copy on disk, because the next free name
                // asked for afterwards is Copy 2 rather than Copy 1.
                Assert.Equal(Path.Combine(tmp.Path, "a - Copy 1.txt"), FileAndFolderHelpers.CloneFile(f));
                Assert.Equal(Path.Combine(tmp.Path, "a - Copy 2.txt"), FileAndFolderHelpers.GetFilePathForClone(f));
            }
        }

        [Fact]
        public void UnglobFilesRecurse_ExpandsListsWildcardsAndDepth()
        {
            using (var tmp = new TempFolder())
            {
                tmp.File("a.log", "a");
                tmp.File("b.log", "b");
                tmp.File("x.txt", "x");
                tmp.File("sub/c.log", "c");
                tmp.File("sub/deeper/d.log", "d");
                var pattern = Path.Combine(tmp.Path, "*.log");

                // Depth 0 finds a.log and b.log, depth 1 adds sub/c.log, and -1 (no limit) also
                // adds sub/deeper/d.log; x.txt never matches *.log.
                Assert.Equal(2, MultiFileTextReaderFactory.UnglobFilesRecurse(pattern, 0).Count);
                Assert.Equal(3, MultiFileTextReaderFactory.UnglobFilesRecurse(pattern, 1).Count);
                Assert.Equal(4, MultiFileTextReaderFactory.UnglobFilesRecurse(pattern, -1).Count);

                // A semicolon list names files directly, so x.txt is kept even though it is not a
                // .log file, and the result follows the order of the list.
                var list = MultiFileTextReaderFactory.UnglobFilesRecurse(Path.Combine(tmp.Path, "a.log") + ";" + Path.Combine(tmp.Path, "x.txt"));
                Assert.Equal(new[] { "a.log", "x.txt" }, list.Select(Path.GetFileName).ToArray());
            }
        }

        [Fact]
        public void MultiFileTextReader_ReadsFilesInTurnAndSkipsFilteredEnds()
        {
            using (var tmp = new TempFolder())
            {
                var f1 = tmp.File("1.txt", "a\n# trailing comment\n");
                var f2 = tmp.File("2.txt", "b\n");
                var options = new AdvancedTextReaderOptions { StartOfLineComment = "#" };
                // The options apply to each file in turn, so the trailing comment line of 1.txt is
                // dropped before reading moves on to 2.txt.
                using (var reader = MultiFileTextReaderFactory.GetMultiFileTextReader(f1 + ";" + f2, -1, options))
                {
                    Assert.Equal("a", reader.ReadLine());
                    Assert.Equal("b", reader.ReadLine());
                    Assert.Null(reader.ReadLine());
                }
            }
        }
    }
}
