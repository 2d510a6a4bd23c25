using System.IO;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// 帳票ドキュメント
	/// </summary>
	/// <remarks>
	/// Only the temporary folder is here so far: the report API (008) keeps its work files
	/// there. The document's pages for the preview, printing and PDF come with those jobs.
	/// </remarks>
	public class Document
	{
		private static string temporaryPath;

		/// <summary>
		/// 一時ファイルの格納場所 (未設定の時はシステムの一時フォルダ)
		/// </summary>
		public static string TemporaryPath
		{
			get { return string.IsNullOrEmpty(temporaryPath) ? Path.GetTempPath() : temporaryPath; }
			set { temporaryPath = value; }
		}
	}
}
