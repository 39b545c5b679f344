/*
 * Works out a free path for a copy of a file and can make the copy. GetFilePathForClone tries
 * numbered names in the destination folder until one does not exist, and CloneFile copies the file
 * to that path.
 */
using System.IO;

namespace AlreLor.InputOutput
{
	public class FileAndFolderHelpers
	{
		public static string GetFilePathForClone(string filePath, string destinationFolder = null, string namePattern = "{0} - Copy {2}.{1}")
		{
			string LFolder = Path.GetDirectoryName(filePath);
			string LFileName = Path.GetFileNameWithoutExtension(filePath);
			string LFileExt = Path.GetExtension(filePath).TrimStart('.');
			if (string.IsNullOrWhiteSpace(destinationFolder))
				destinationFolder = LFolder;
			int LCopyNumber = 1;
			string NewName = Path.Combine(destinationFolder, string.Format(namePattern, LFileName, LFileExt, LCopyNumber));
			// With C:\a\report.txt and the default pattern, the first try is C:\a\report - Copy
			// 1.txt; while that exists, the number goes up to 2, 3 and so on.
			while (File.Exists(NewName))
			{
				LCopyNumber++;
				NewName = Path.Combine(destinationFolder, string.Format(namePattern, LFileName, LFileExt, LCopyNumber));
			}
			return NewName;
		}

		public static string CloneFile(string filePath, string destinationFolder = null, string namePattern = "{0} - Copy {2}.{1}")
		{
			string NewName = GetFilePathForClone(filePath, destinationFolder, namePattern);
			// File.Copy is called without overwrite, so it throws if a file appears at the chosen
			// path between the check and the copy.
			File.Copy(filePath, NewName);
			return NewName;
		}
	}
}
