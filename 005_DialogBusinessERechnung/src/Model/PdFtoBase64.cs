using System.IO;

namespace Dialog.Business.ERechnung.Model
{
	public class PdFtoBase64
	{
		public string Base64String;
		/// <summary>
		/// Returns a base 64 string representing the passed path to the pdf file.
		/// </summary>
		public string GetBase64FromPdf(string path)
		{
			Base64String = System.Convert.ToBase64String(GetBytes(path));
			return Base64String;
		}

		/// <summary>
		/// Returns a byte array.
		/// </summary>
		public byte[] GetBytes(string str)
		{
			var fileInfo = new FileInfo(str);
			using (var fileStream = File.OpenRead(str))
			{
				return new BinaryReader(fileStream).ReadBytes((int)fileInfo.Length);
			}
		}

		/// <summary>
		/// Decodes a base 64 string to a PDF file.
		/// </summary>
		public void DecodeBase64(string base64, string pathAndFilename)
		{
			byte[] bytes = System.Convert.FromBase64String(base64);
			using (FileStream fileStream = new FileStream(pathAndFilename, FileMode.Create, FileAccess.Write))
			{
				BinaryWriter binaryWriter = new BinaryWriter(fileStream);
				binaryWriter.Write(bytes, 0, bytes.Length);
				binaryWriter.Flush();
				binaryWriter.Close();
			}
		}
	}
}
