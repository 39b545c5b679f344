/*
 * Turns a string listing files into a MultiFileTextReader. The string is split on commas or
 * semicolons, each entry is trimmed, and each entry is expanded. An entry with * or ? is either
 * passed through as an absolute non-file URI or matched against the file system. Any other entry
 * is resolved to a full path. Folder expansion walks subdirectories depth-first with an explicit
 * stack, and the recurse argument limits the depth. Errors are rethrown unless the ignore flag is
 * set, in which case the failing entry or folder is skipped.
 */
#region Using Directives

using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Text.RegularExpressions;
using log4net;

#endregion

namespace AlreLor.InputOutput
{
    public static class MultiFileTextReaderFactory
    {
        /// <summary>
        /// Splits on a comma or semicolon with surrounding whitespace. The negative lookahead
        /// rejects a separator that sits inside a double-quoted entry, where a doubled quote or a
        /// backslash-quote is allowed. For example, a.txt, "b,c.txt" splits into two entries, not
        /// three.
        /// </summary>
        private static Regex _FilesSeparatorRegex = new Regex(@"\s*[;,]\s*(?!(?<=(?:^|[;,])\s*""(?:[^""]|""""|\\"")*[;,]\s*)(?:[^""]|""""|\\"")*""\s*(?:[;,]|$))",
                        RegexOptions.Compiled);

        public static MultiFileTextReader GetMultiFileTextReader(string from, int recurse = -1,AdvancedTextReaderOptions options = null)
        {
            // recurse defaults to -1, meaning wildcard entries are searched through every
            // subfolder depth.
            return new MultiFileTextReader(UnglobFilesRecurse(from, recurse).ToArray(),options);
        }

        /// <summary>
        /// Trimmed from both ends of each entry, so quotes that protected a separator are removed
        /// before the entry is used as a path.
        /// </summary>
        private static char[] trimChars = { ' ', '\t', '\n', '\r', '"', '\'' };

        public static Queue<string> UnglobFilesRecurse(string from, int recurse = -1, bool bIgnoreError = false)
        {
            var ret = new Queue<string>();
            foreach (var vnFile in _FilesSeparatorRegex.Split(from))
            {
                try
                {
                    string fileUri = vnFile.Trim(trimChars);
                    // Only entries containing a wildcard are expanded. Any other entry is queued
                    // as a single path, whether or not the file exists.
                    if (fileUri.Contains("*") || fileUri.Contains("?"))
                    {
                        Uri uri;
                        // Absolute URIs that are not file URIs are queued unexpanded, so whatever
                        // opens them handles the wildcard.
                        if (Uri.TryCreate(fileUri, UriKind.Absolute, out uri) && !uri.IsFile)
                        {
                            ret.Enqueue(fileUri); // Let the reader handle the search.
                            continue;
                        }
                        // Path.Combine returns the entry unchanged when it is already rooted. The
                        // wildcard is honored only in the last path segment, which becomes the
                        // search pattern. The directory part is used literally.
                        var fullFileName = Path.Combine(Directory.GetCurrentDirectory(), fileUri);
                        fileUri = Path.GetFileName(fileUri);
                        foreach (string vsFile1 in UnglobFoldersRecurse(Path.GetDirectoryName(fullFileName), fileUri, recurse, bIgnoreError))
                        {
                            ret.Enqueue(vsFile1);
                        }
                    }
                    else
                    {
                        try
                        {
                            // If the path cannot be resolved, the exception is swallowed and the
                            // trimmed text is queued as it stands.
                            fileUri = Path.GetFullPath(fileUri);
                        }
                        catch
                        {
                        }
                        ret.Enqueue(fileUri);
                    }
                }
                catch (Exception)
                {
                    // An error on one entry aborts the whole call, unless bIgnoreError is set, in
                    // which case that entry is skipped and the rest are still processed.
                    if (!bIgnoreError)
                    {
                        throw;
                    }
                }
            }
            return ret;
        }

        private static string[] UnglobFoldersRecurse(string initial, string searchPattern, int recurse = -1,
          bool bIgnoreError = false)
        {
            var result = new List<string>();
            var stack = new Stack<string>();
            // Depth-first walk with an explicit stack. Subfolders are popped in reverse of the
            // order GetDirectories lists them, and the result is not sorted.
            stack.Push(initial);
            while (stack.Count > 0)
            {
                var dirDown = stack.Pop();
                try
                {
                    result.AddRange(Directory.GetFiles(dirDown, searchPattern));
                    // A negative recurse means there is no depth limit.
                    if (recurse >= 0)
                    {
                        // Depth is the number of separators left after removing the start folder
                        // from the path. For example, with start C:\logs, C:\logs gives "" and
                        // depth 0, and C:\logs\a gives \a and depth 1. So recurse 0 searches only
                        // the start folder, and recurse 1 adds its direct subfolders. Files of a
                        // folder are collected before this check.
                        if (dirDown.Replace(initial, "").Split(new[] {'\\', '/'}).Length - 1 >= recurse)
                        {
                            continue;
                        }
                    }

                    foreach (string dn in Directory.GetDirectories(dirDown))
                    {
                        stack.Push(dn);
                    }
                }
                catch (Exception)
                {
                    // With bIgnoreError set, a folder that fails is skipped, along with its
                    // subfolders, and the walk continues.
                    if (!bIgnoreError)
                    {
                        throw;
                    }
                }
            }
            return result.ToArray();
        }
    }
}
