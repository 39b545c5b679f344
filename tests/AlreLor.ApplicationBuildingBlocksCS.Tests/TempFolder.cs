/*
 * Gives each test its own uniquely named folder under the temp path, writes text files into it,
 * and deletes the whole tree on dispose.
 */
using System;
using System.IO;

namespace AlreLor.ApplicationBuildingBlocksCS.Tests
{
    /// <summary>A fresh folder under the temp path, deleted on dispose.</summary>
    public sealed class TempFolder : IDisposable
    {
        public string Path { get; } = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "abb-" + Guid.NewGuid().ToString("N"));

        public TempFolder() { Directory.CreateDirectory(Path); }

        public string File(string name, string text)
        {
            var p = System.IO.Path.Combine(Path, name);
            // Names may include subfolders, as in sub/c.log, so the parent folder is created
            // first.
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(p));
            System.IO.File.WriteAllText(p, text);
            return p;
        }

        public void Dispose()
        {
            // Delete errors are swallowed, so cleanup never fails a test.
            try { Directory.Delete(Path, true); } catch { }
        }
    }
}
