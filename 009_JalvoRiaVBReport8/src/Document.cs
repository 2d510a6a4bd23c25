using System;
using System.Collections.Generic;
using System.IO;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// 帳票ドキュメント
	/// </summary>
	/// <remarks>
	/// The pages of the reports started under one name: one ViewData per printed page, filled
	/// from the xls engine when a report ends. Each output sheet has a ReportInfo; its book is
	/// kept in memory and written to a file by Save. The report API (008) also keeps its work
	/// files in the temporary folder.
	/// </remarks>
	public class Document : IDisposable
	{
		private static string temporaryPath;
		private List<ReportInfo> reportInfo = new List<ReportInfo>();
		private List<ViewData> pages = new List<ViewData>();
		/// <summary>ReportInfo ごとのブックの内容</summary>
		private List<byte[]> books = new List<byte[]>();
		private List<string> files = new List<string>();

		public Document()
		{
			this.DefaultCell = "A1";
			this.PrinterName = "";
			this.DocumentName = "";
			this.FileName = "";
		}

		public Document(string name) : this()
		{
			this.DocumentName = name ?? "";
		}

		/// <summary>
		/// 一時ファイルの格納場所 (未設定の時はシステムの一時フォルダ)
		/// </summary>
		public static string TemporaryPath
		{
			get { return string.IsNullOrEmpty(temporaryPath) ? Path.GetTempPath() : temporaryPath; }
			set { temporaryPath = value; }
		}

		/// <summary>レポートID (Report.Start の名前)</summary>
		public string DocumentName { get; set; }

		/// <summary>出力したシートごとの情報</summary>
		public List<ReportInfo> ReportInfo { get { return this.reportInfo; } }

		/// <summary>印刷するページ (1 ページに 1 つ)</summary>
		public List<ViewData> Pages { get { return this.pages; } }

		public ReportType ReportType { get; set; }

		/// <summary>テンプレートのファイル名 (ReportType.File 以外では出力したブック)</summary>
		public string FileName { get; set; }

		public ExcelFileType ExcelFileType { get; set; }

		/// <summary>保存したブックで選択するシート (0 から)</summary>
		public int DefaultSheet { get; set; }

		/// <summary>保存したブックで選択するセル ("A1" の形)</summary>
		public string DefaultCell { get; set; }

		/// <summary>総ページ数</summary>
		public int AllPage { get { return this.pages.Count; } }

		public string PrinterName { get; set; }

		/// <summary>一時フォルダの使われていない Excel ファイル名</summary>
		public string GetRandomExcelName()
		{
			string fileName;
			Tools.GetRandomFileName(TemporaryPath, "DC", this.ExcelFileType == ExcelFileType.xlsx ? "xlsx" : "xls", out fileName);
			return fileName;
		}

		/// <summary>シートを追加します (book は出力したブックの内容)</summary>
		internal void AddReport(ReportInfo info, byte[] book)
		{
			this.reportInfo.Add(info);
			this.books.Add(book);
		}

		/// <summary>
		/// index 番目のシートのブックを一時ファイルに書き、ReportInfo の fileName にします
		/// </summary>
		public void Save(int index)
		{
			string fileName = this.GetRandomExcelName();
			File.WriteAllBytes(fileName, this.books[index]);
			this.files.Add(fileName);
			this.reportInfo[index].fileName = fileName;
		}

		/// <summary>ページとシートの情報を消し、一時ファイルを削除します</summary>
		public void Clear()
		{
			foreach (ViewData page in this.pages)
			{
				page.Dispose();
			}
			this.pages.Clear();
			this.reportInfo.Clear();
			this.books.Clear();
			foreach (string file in this.files)
			{
				File.Delete(file);
			}
			this.files.Clear();
		}

		public void Dispose()
		{
			this.Clear();
		}
	}
}
