#region

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using SharpCompress.Readers;
using AlreLor.Utilities;

#endregion

namespace AlreLor.InputOutput
{
	/// <summary>
	///     Static class used to create a stream based on a resource identified by a URI.
	///     The stream can originate from many different schemes and the resulting data may
	///     be 0-n compressed.
	///
	///     This class provides methods for creating streams based on the string value of
	///     a well formed URI with a supported scheme.
	///
	///     Currently the following URI schemes are provided support for:
	///         file:  http:  https:  ftp:  ftps:  stdout:
	/// </summary>
	public static class StreamFactory
	{
		/// <summary>
		///     Static constructor for the StreamFactory. Initializes the stream builders dictionary for this
		///     factory. This dictionary is public, thus allowing you to hook your own stream builders here.
		///     Keys should be strings referring to uri schemes and values
		///     should be delegates which will provide a stream for that scheme.
		/// </summary>
		static StreamFactory()
		{
			StreamBuilders = new Dictionary<String, Func<Uri, Stream>>(StringComparer.OrdinalIgnoreCase);
			InitCommonStreamBuilders();
		}

		/// <summary>
		/// Gets all streams from wilcards The stream is a tuple of a string (memberRealativePathFilename)
		/// the path is always relative to the base directory path.
		/// For exemple
		///    input file name: gt://c:\data\*.gr
		///    item 1: <"gr\file1.gr", Stream>
		///    item 2: <"gr\file2.gr", Stream>
		///
		/// input file name: gt://c:\data\data[1..3].gr
		///    item 1: <"file1.gr", Stream>
		///    item 2: <"file2.gr", Stream>
		///    item 3: <"file3.gr", Stream>
		/// </summary>
		/// <param name="from">The input GraphTexter wildcard string</param>
		/// <param name="recurse">recurse to subdirectories, -1 for no limit, 0 for no recurse</param>
		/// <returns>returns all filenames with the corresponding streams</returns>
		/// <exception cref="System.Exception"></exception>
		public static IEnumerable<Tuple<String, Stream>> GetStreams(String from, int recurse = -1)
		{
			var files = MultiFileTextReaderFactory.UnglobFilesRecurse(from, recurse, true);

			foreach (String file in files)
			{
				String name = Regex.Replace(file, @"(?<g1>\w+:\/\/)\S+?@(?<g2>\S+)", @"$1$2");

				var stream = GetStream(file);

				if (stream != null)
				{
					yield return Tuple.Create(name, stream);
				}
			}
		}

		/// <summary>
		///     Gets the stream builders.
		/// </summary>
		/// <value>The stream builders.</value>
		public static Dictionary<String, Func<Uri, Stream>> StreamBuilders { get; }

		/// <summary>
		///     Gets the stream.
		/// </summary>
		/// <param name="uriString">The URI string.</param>
		/// <returns>Stream.</returns>
		/// <exception cref="NullReferenceException">
		///     Can't open the input stream ' + uriString +
		///     ' There is not stream builder for scheme ' + uri.Scheme
		/// </exception>
		/// <exception cref="IOException">Error opening stream: " + ex.Message + " - [URI: " + uriString + "]</exception>
		public static Stream GetStream(String uriString)
		{
			String fullpath = uriString;

			try
			{
				var uri = new Uri(uriString);

				String path = uri.AbsolutePath;

				// get the stream builder for this file type 
				Func<Uri, Stream> builder;
				StreamBuilders.TryGetValue(uri.Scheme, out builder);
				if (builder == null)
				{
					throw new NullReferenceException("Can't open the input stream '" + uriString +
													"' There is not stream builder for scheme '" + uri.Scheme + "'");
				}

				fullpath = uri.Scheme + "://" + uri.Host + uri.LocalPath;

				// open the base stream
				Stream fileStream = builder(uri);

				// if encrypted wrap in Rijndael decrypt
				if (path.EndsWith(".encrypted", StringComparison.InvariantCultureIgnoreCase))
				{
					String key = "0000000000000000000000000000";
					String iv = "00";

					if (!String.IsNullOrEmpty(uri.UserInfo))
					{
						if (uri.UserInfo.Contains(":"))
						{
							key = Uri.UnescapeDataString(uri.UserInfo.Split(':')[0]);
							iv = Uri.UnescapeDataString(uri.UserInfo.Split(':')[1]);
						}
						else
						{
							key = Uri.UnescapeDataString(uri.UserInfo);
						}
					}

					byte[] keyBytes = key.FromHexString();
					byte[] ivBytes = iv.FromHexString();

					if (keyBytes.Length < 32)
					{
						byte[] arr = new byte[32];
						Buffer.BlockCopy(keyBytes, 0, arr, 0, keyBytes.Length);
						keyBytes = arr;
					}

					if (ivBytes.Length < 16)
					{
						byte[] arr = new byte[16];
						Buffer.BlockCopy(ivBytes, 0, arr, 0, ivBytes.Length);
						ivBytes = arr;
					}

					// Use Rijndael (256-bit AES) to read the file stream
					using (var rijAlg = new RijndaelManaged()
					{
						KeySize = 256,
						Mode = CipherMode.CBC,
						Padding = PaddingMode.None,
						BlockSize = 16 * 8
					})
					{
						// wrap the file stream in a decryption stream reader
						fileStream = new CryptoStream(
							fileStream,
							rijAlg.CreateDecryptor(keyBytes, ivBytes),
							CryptoStreamMode.Read);
					}

					// remove the encryption suffix from the path
					path = path.Substring(0, path.Length - ".encrypted".Length);
				}

				// if this a compressed file
				if (path.EndsWith(".gz", StringComparison.InvariantCultureIgnoreCase))
				{
					fileStream = new GZipStream(fileStream, CompressionMode.Decompress, false);
				}
				// archived file
				else if // load the input file based on the type
					(
						path.EndsWith(".zip", StringComparison.InvariantCultureIgnoreCase) ||
						path.EndsWith(".rar", StringComparison.InvariantCultureIgnoreCase) ||
						path.EndsWith(".7z", StringComparison.InvariantCultureIgnoreCase) ||
						path.EndsWith(".tar", StringComparison.InvariantCultureIgnoreCase) ||
						path.EndsWith(".bzip", StringComparison.InvariantCultureIgnoreCase))
				{
					String password = null;
					String entryPath = null;

					if (!String.IsNullOrEmpty(uri.UserInfo))
					{
						if (uri.UserInfo.Contains(":"))
						{
							password = Uri.UnescapeDataString(uri.UserInfo.Split(':')[0]);
							entryPath = Uri.UnescapeDataString(uri.UserInfo.Split(':')[1]);
						}
						else
						{
							password = Uri.UnescapeDataString(uri.UserInfo);
						}
					}

					Stream rarFs = fileStream;
					var reader = ReaderFactory.Open(rarFs, new ReaderOptions
					{
						LeaveStreamOpen = true,
						Password = password,
					});

					while (true)
					{
						if (reader.MoveToNextEntry())
						{
							if (reader.Entry.IsDirectory || (entryPath != null && !reader.Entry.Key.Equals(entryPath, StringComparison.InvariantCultureIgnoreCase)))
							{
								continue;
							}

							fileStream = reader.OpenEntryStream();
						}
						else
							throw new FileNotFoundException("The archive holds no such file entry.", entryPath);

						break;
					}
				}

				return fileStream;
			}
			catch (Exception ex)
			{
				throw new IOException("Error opening stream: " + ex.Message + " - [URI: " + fullpath + "]", ex);
			}
		}

		/// <summary>
		///     Reads all text from a resource identified by a URI.
		/// </summary>
		/// <param name="uriString">The URI string.</param>
		/// <returns>System.String.</returns>
		public static String ReadAllText(String uriString)
		{
			using (Stream fileStream = GetStream(uriString))
			{
				return new StreamReader(fileStream).ReadToEnd();
			}
		}

		/// <summary>
		///     Reads all bytes from a URI.
		/// </summary>
		/// <param name="uriString">The URI.</param>
		/// <returns>System.Byte[].</returns>
		public static Byte[] ReadAllBytes(String uriString)
		{
			using (MemoryStream fs = ReadAllToMemoryStreamBytes(uriString))
			{
				return fs.ToArray();
			}
		}

		/// <summary>
		///     Reads all content sent back from a Stream into a MemoryStream.
		/// </summary>
		/// <param name="uriString">The URI.</param>
		/// <returns>MemoryStream.</returns>
		public static MemoryStream ReadAllToMemoryStreamBytes(String uriString)
		{
			using (Stream fileStream = GetStream(uriString))
			{
				var outFile = new MemoryStream();
				fileStream.CopyTo(outFile);
				return outFile;
			}
		}

		/// <summary>
		///     Inits the common streams. Add any new common streams here AS WELL as in the GetStream method.
		/// </summary>
		private static void InitCommonStreamBuilders()
		{
			StreamBuilders["file"] = u => { return OpenFileStream(u); };
			StreamBuilders["http"] = u => { return OpenHttpStream(u); };
			StreamBuilders["https"] = u => { return OpenHttpStream(u); };
			StreamBuilders["ftp"] = u => { return OpenFtpStream(u, false); };
			StreamBuilders["ftps"] = u => { return OpenFtpStream(u, true); };
			StreamBuilders["stdout"] = u => { return OpenStandardOutputStream(u); };
		}

		/// <summary>
		///     Opens a file stream and returns it.
		/// </summary>
		/// <param name="uri">The URI.</param>
		/// <returns>Stream.</returns>
		public static Stream OpenFileStream(Uri uri)
		{
			return new FileStream(uri.LocalPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
		}

		/// <summary>
		///     Opens the HTTP stream and returns it.
		/// </summary>
		/// <param name="uri">The URI.</param>
		/// <returns>Stream.</returns>
		public static Stream OpenHttpStream(Uri uri)
		{
			// Enable basic security certificate levels
			ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11
				| SecurityProtocolType.Tls12;

			var client = new WebClient();

			// Set the username and password if specified, otherwise ignore
			if (!String.IsNullOrEmpty(uri.UserInfo))
			{
				if (uri.UserInfo.Contains(":"))
				{
					String user = Uri.UnescapeDataString(uri.UserInfo.Split(':')[0]);
					String pass = Uri.UnescapeDataString(uri.UserInfo.Split(':')[1]);

					client.Credentials = new NetworkCredential(user, pass);
				}
				else
				{
					String user = Uri.UnescapeDataString(uri.UserInfo);
					String pass = "";
					client.Credentials = new NetworkCredential(user, pass);
				}
			}

			return client.OpenRead(uri);
		}

		/// <summary>
		///     Opens the FTP stream and returns it.
		/// </summary>
		/// <param name="uri">The URI.</param>
		/// <param name="useSSL"></param>
		/// <returns>Stream.</returns>
		public static Stream OpenFtpStream(Uri uri, bool useSSL)
		{
			FtpWebRequest request = (FtpWebRequest)WebRequest.Create(uri);
			
			if (!String.IsNullOrEmpty(uri.UserInfo))
			{
				if (uri.UserInfo.Contains(":"))
				{
					String user = Uri.UnescapeDataString(uri.UserInfo.Split(':')[0]);
					String pass = Uri.UnescapeDataString(uri.UserInfo.Split(':')[1]);

					request.Credentials = new NetworkCredential(user, pass);
				}
				else
				{
					String user = Uri.UnescapeDataString(uri.UserInfo);
					String pass = "";
					request.Credentials = new NetworkCredential(user, pass);
				}
			}

			request.KeepAlive = false;
			request.Method = "RETR";
			request.UseBinary = true;
			request.EnableSsl = useSSL;

			return request.GetResponse().GetResponseStream();
		}

		/// <summary>
		///     Parses the query arguments.
		/// </summary>
		/// <param name="query">The query.</param>
		/// <returns>Dictionary&lt;System.String, System.String&gt;.</returns>
		private static Dictionary<String, String> ParseQueryArgs(String query)
		{
			if (String.IsNullOrEmpty(query))
			{
				return null;
			}
			else
			{
				return query.Substring(1).Split('&').Select(q => q.Split('=')).ToDictionary(q => q.FirstOrDefault(),
					q => q.Skip(1).FirstOrDefault());
			}
		}

		/// <summary>
		///     Opens the standard output stream and returns it.
		/// </summary>
		/// <param name="uri">The URI.</param>
		/// <returns>Stream.</returns>
		public static Stream OpenStandardOutputStream(Uri uri)
		{
			String process = uri.LocalPath;
			Path.GetExtension(process).ToLower();

			var p = new Process
			{
				StartInfo =
				{
					CreateNoWindow = true,
					RedirectStandardOutput = true,
					RedirectStandardInput = true,
					UseShellExecute = false
				}
			};

			p.StartInfo.Arguments = uri.Query.Length > 0 ? Uri.UnescapeDataString(uri.Query.Substring(1)) : null;

			p.StartInfo.FileName = process;
			p.Start();

			return p.StandardOutput.BaseStream;
		}
	}
}
