/*
 * Converts text to gzip-compressed UTF-8 bytes and back; DecompressString reverses CompressString.
 */
using System.IO;
using System.IO.Compression;
using System.Text;

namespace ValteMex.VIM.Common.Helpers
{
	/// <summary>
	/// Compresses text (UTF-8, gzip) and back.
	/// </summary>
	public static class CompressorHelper
	{
		public static byte[] CompressString(string text)
		{
			var bytes = Encoding.UTF8.GetBytes(text);
			using (var output = new MemoryStream())
			{
				// The gzip stream is disposed before ToArray so that its final block and trailer
				// reach the MemoryStream; reading the array earlier would give incomplete data.
				using (var gzip = new GZipStream(output, CompressionMode.Compress))
				{
					gzip.Write(bytes, 0, bytes.Length);
				}
				return output.ToArray();
			}
		}

		public static string DecompressString(byte[] data)
		{
			using (var gzip = new GZipStream(new MemoryStream(data), CompressionMode.Decompress))
			using (var reader = new StreamReader(gzip, Encoding.UTF8))
			{
				return reader.ReadToEnd();
			}
		}
	}
}
