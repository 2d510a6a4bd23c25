/*
 * Edits a report template as a tree of CellInfo objects: a book node at the root, sheets under it,
 * then cell or section items, with a property grid showing the selected node's CellInfo. Node Tags
 * hold the CellInfo objects themselves, and GetCellInfos rebuilds each CellInfoes list from the
 * tree, so the tree stays the source of truth until it is read back. Undoable changes go through
 * InsertNode, RemoveNode or ModifyProperty, which push an UndoRec and clear the redo list;
 * MoveNode pairs a remove with an insert so Undo and Redo replay both together. Drags of tree
 * nodes move them, while drags carrying Excel data are tracked in DragOver and imported on a timer
 * tick after the drop.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using JalvoRia.VBReport8.Design;

namespace JalvoRia.VBReport8
{
	/// <summary>
	/// Summary description for CellInfoEditor.
	/// </summary>
	public class CellInfoEditor : UserControl
	{
		private string excelFileName = "";
		private string excelSheetName = "";
		/// <summary>
		/// Default variable marker, passed to ExcelDrop.GetVariableData and shown in the drag label
		/// during a variable import.
		/// </summary>
		private string keyword = "**";
		/// <summary>
		/// Holds ReportType, DataSource and FileType, which the handlers read throughout;
		/// SetCellInfos replaces it, and only GetCellInfos writes its BookInfo.
		/// </summary>
		private Cells cells = new Cells();

		/// <summary>
		/// With wParam 0 the tree draws the insert mark before the item whose handle is in lParam;
		/// an lParam of 0 removes the mark.
		/// </summary>
		private const uint TVM_SETINSERTMARK = 0x111A;
		[DllImport("user32.dll", CharSet = CharSet.Unicode)]
		private extern static int SendMessage(IntPtr hWnd, uint Msg, IntPtr wParam, IntPtr lParam);
		// user32's SendMessage is missing under Mono: there the tree scrolls one line through TopNode and shows no
		// insert mark. False where user32 is to send the message.
		private static bool SendInProcess(IntPtr hWnd, uint Msg, IntPtr wParam)
		{
			// Non-Unix platforms return false, so the caller sends the real message through
			// user32.
			if (Environment.OSVersion.Platform != PlatformID.Unix) return false;
			TreeView tree = Control.FromHandle(hWnd) as TreeView;
			// Only WM_VSCROLL is emulated: SB_LINEUP moves TopNode to the previous visible node
			// and any other wParam to the next. Other messages, such as the insert mark, are
			// dropped while still returning true.
			TreeNode top = Msg == WM_VSCROLL && tree != null ? tree.TopNode : null;
			top = top == null ? null : wParam == (IntPtr)SB_LINEUP ? top.PrevVisibleNode : top.NextVisibleNode;
			// At the first or last visible node there is no neighbour, and TopNode stays where it
			// is.
			if (top != null)
				tree.TopNode = top;
			return true;
		}

		private const uint WM_VSCROLL = 0x0115; 
		private const int SB_LINEUP = 0;
		private const int SB_LINEDOWN = 1;
		/// <summary>
		/// DragOver scrolls one line per event while the pointer is within 6 pixels of the tree's
		/// top or bottom edge.
		/// </summary>
		private const int scrollMargin = 6; // ドラッグ時に自動スクロールを行う拡大量

		/// <summary>
		/// Node the pointer was last over during a drag, or the last sheet when over empty space.
		/// DragEnter resets it to null; the drop, the timer import and SetData add new nodes
		/// relative to it.
		/// </summary>
		private TreeNode dropTreeNode = null;
		/// <summary>
		/// True when the pointer is in the top third of the drop node: new or moved nodes then go
		/// before it as a sibling instead of under it.
		/// </summary>
		private bool insertMode = false;
		/// <summary>
		/// Effect chosen by the latest DragOver; when it is None, DragDrop only removes the drag
		/// visuals.
		/// </summary>
		private DragDropEffects effect = DragDropEffects.None;
		/// <summary>
		/// Floating label that follows the pointer during a drag, showing the dragged node's text,
		/// the Excel cell reference or the variable keyword.
		/// </summary>
		private TransparentLabel dropLabel = null;
		/// <summary>
		/// Drop arguments kept for timer_Tick, which reads the Excel data after the DragDrop
		/// handler has returned.
		/// </summary>
		private DragEventArgs dragEventArgs = null;
		/// <summary>
		/// Clone of the selected node's CellInfo, taken on selection and after each ModifyProperty;
		/// it becomes the before-state of the next property edit.
		/// </summary>
		private CellInfo oldCellInfo = null;
		/// <summary>
		/// Passed as-is to ExcelDrop.GetVariableData during a variable import.
		/// </summary>
		private bool deleteKeyword = false;

		// 操作記録
		private List<UndoRec> undoList = new List<UndoRec>();
		/// <summary>
		/// Records moved here by Undo, newest last. Any new record clears this list, so Redo only
		/// replays an unbroken chain of undone steps.
		/// </summary>
		private List<UndoRec> redoList = new List<UndoRec>();

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.OpenFileDialog openFileDialog;
		private System.Windows.Forms.PropertyGrid propertyGrid;
		private System.Windows.Forms.ToolStripButton removeButton;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
		private System.Windows.Forms.ToolStripButton moveDownButton;
		private System.Windows.Forms.ToolStripButton moveUpButton;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
		private System.Windows.Forms.ToolStripButton addChildButton;
		private System.Windows.Forms.ToolStrip toolStrip;
		private System.Windows.Forms.ImageList imageList;
		private System.Windows.Forms.ToolStripMenuItem removeMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator4;
		private System.Windows.Forms.ToolStripMenuItem moveDownMenuItem;
		private System.Windows.Forms.ToolStripMenuItem moveUpMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
		private System.Windows.Forms.ToolStripMenuItem addChildMenuItem;
		private System.Windows.Forms.ContextMenuStrip contextMenuStrip;
		private System.Windows.Forms.TreeView treeView;
		private System.Windows.Forms.Timer timer;
		private System.Windows.Forms.SplitContainer splitContainer;

		private enum Operation
		{
			Insert,
			Remove,
			Modify
		}

		/// <summary>
		/// One undoable step. Insert and Remove keep the parent, index and node so Nodes.Insert and
		/// RemoveAt can be reversed; Modify keeps CellInfo clones from before and after the edit.
		/// </summary>
		private class UndoRec
		{
			public Operation Operation;
			public TreeNode ParentNode;
			public int Index;
			public TreeNode Node;
			public CellInfo oldCellInfo;
			public CellInfo newCellInfo;
			/// <summary>
			/// Set on both records of a MoveNode pair, so Undo and Redo handle two records at once.
			/// </summary>
			public bool Move;
		}

		// イベントディリゲートの宣言など
		public event EditModifiedEventHandler EditModified;
		public delegate void EditModifiedEventHandler(object sender, EventArgs e);
		public event TemplateEditorDragEnterEventHandler TemplateEditorDragEnter;
		public delegate void TemplateEditorDragEnterEventHandler(object sender, EventArgs e);
		public event TemplateEditorDropOverEventHandler TemplateEditorDropOver;
		public delegate void TemplateEditorDropOverEventHandler(object sender, EventArgs e);
		public event FileNewEventHandler FileNew;
		public delegate void FileNewEventHandler(object sender, EventArgs e);
		public event FileOpenEventHandler FileOpen;
		public delegate void FileOpenEventHandler(object sender, EventArgs e);
		public event FileSaveEventHandler FileSave;
		public delegate void FileSaveEventHandler(object sender, EventArgs e);

		// イベント起動
		protected virtual void OnTemplateEditorDragEnter()
		{
			if (TemplateEditorDragEnter != null)
				this.TemplateEditorDragEnter(this, new EventArgs());
		}
		protected virtual void OnTemplateEditorDropOver()
		{
			if (TemplateEditorDropOver != null)
				this.TemplateEditorDropOver(this, new EventArgs());
		}
		private void OnFileNew()
		{
			if (FileNew != null)
				this.FileNew(this, new EventArgs());
		}
		private void OnFileOpen()
		{
			if (FileOpen != null)
				this.FileOpen(this, new EventArgs());
		}
		private void OnFileSave()
		{
			if (FileSave != null)
				this.FileSave(this, new EventArgs());
		}

		public CellInfoEditor()
		{
			// この呼び出しはデザイナで必要です。
			InitializeComponent();
			
			// ドロップ用ラベルの作成
			this.dropLabel = new TransparentLabel();
			// The label is created once and reused for every drag; DragEnter and DragOver set its
			// text, colour, position and visibility.
			this.dropLabel.BackColor = System.Drawing.Color.Transparent;
			this.dropLabel.Text = "JalvoRia";
			this.dropLabel.Size = new System.Drawing.Size(192, 23);
			this.Controls.Add(this.dropLabel);
		}

		// Undo処理可能か
		public bool CanUndo
		{
			get
			{
				return undoList.Count > 0;
			}
		}

		// Redo処理可能か
		public bool CanRedo
		{
			get
			{
				return redoList.Count > 0;
			}
		}

		// 変数記号
		public string Keyword
		{
			get { return this.keyword; }
			set { this.keyword = value; }
		}

		// ルート要素が選択されているか
		public bool IsRootSelected
		{
			get
			{
				// True only when the selected node has no parent, which is the top book node.
				TreeNode selectNode = this.treeView.SelectedNode;
				if (selectNode == null)
					return false;

				if (selectNode.Parent != null)
					return false;

				return true;
			}
		}

		[Category("動作")]
		[Description("")]
		[Browsable(true)]
		public System.Windows.Forms.Orientation Orientation
		{
			set { this.splitContainer.Orientation = value; }
		}

		public string ExcelFileName
		{
			set { this.excelFileName = value; }
		}

		public string ExcelSheetName
		{
			set { this.excelSheetName = value; }
		}

		public ReportType ReportType
		{
			// Ignored while cells is null; Clear, AddSectionNode and the drag handlers later read
			// the type back from cells.
			set
			{
				if (this.cells != null)
					cells.ReportType = value;
			}
		}

		/// <summary>
		/// クリア
		/// </summary>
		public void Clear()
		{
			// シート
			excelFileName = "";
			excelSheetName = "";
			// Rebuilds a new tree from scratch: a book node whose single sheet node has InfoKind
			// RootCell, with the sheet's image index taken from that kind.
			CellInfo sheetCellInfo = new CellInfo();
			sheetCellInfo.ID = "新しいシート";
			sheetCellInfo.InfoKind = InfoKind.RootCell;
			TreeNode sheetTreeNode = new TreeNode();
			sheetTreeNode.Text = sheetCellInfo.ID;
			sheetTreeNode.ImageIndex = sheetTreeNode.SelectedImageIndex = sheetCellInfo.InfoKind;
			sheetTreeNode.Tag = sheetCellInfo;

			// ブック
			CellInfo bookCellInfo = new CellInfo();
			bookCellInfo.ID = "新しいブック";
			bookCellInfo.InfoKind = this.cells.ReportType == ReportType.SimpleGrid ? InfoKind.ReportInfo : InfoKind.Page;
			bookCellInfo.CellValue.DataSource = this.cells.DataSource;
			TreeNode bookTreeNode = new TreeNode();
			bookTreeNode.Text = bookCellInfo.ID;
			bookTreeNode.ImageIndex = bookTreeNode.SelectedImageIndex = 0;
			bookTreeNode.Nodes.Add(sheetTreeNode);
			bookTreeNode.Tag = bookCellInfo;

			// セクションレポートの場合は、子要素にも登録する
			// レポートヘッダ
			if (this.cells.ReportType == ReportType.SectionReport)
			{
				// Section reports start with header, detail and footer on rows 0, 1 and 2, each a
				// range over columns 0 to 1. These are the rows AddSectionNode computes for kinds
				// 3, 2 and 4.
				CellInfo headerInfo = new CellInfo();
				headerInfo.ID = "レポートヘッダ";
				headerInfo.CellPosition.StartRowIndex = 0;
				headerInfo.CellPosition.StartColumnIndex = 0;
				headerInfo.CellPosition.EndRowIndex = 0;
				headerInfo.CellPosition.EndColumnIndex = 1;
				headerInfo.CellPosition.RangeCell = true;
				headerInfo.InfoKind = InfoKind.SectionHeaderCell;
				TreeNode headerNode = new TreeNode();
				headerNode.Text = headerInfo.ID;
				headerNode.ImageIndex = headerNode.SelectedImageIndex = 2;
				headerNode.Tag = headerInfo;

				// 明細
				CellInfo detailInfo = new CellInfo();
				detailInfo.ID = "明細";
				detailInfo.CellPosition.StartRowIndex = 1;
				detailInfo.CellPosition.StartColumnIndex = 0;
				detailInfo.CellPosition.EndRowIndex = 1;
				detailInfo.CellPosition.EndColumnIndex = 1;
				detailInfo.CellPosition.RangeCell = true;
				detailInfo.InfoKind = InfoKind.Cell;
				TreeNode detailNode = new TreeNode();
				detailNode.Text = detailInfo.ID;
				detailNode.ImageIndex = detailNode.SelectedImageIndex = 2;
				detailNode.Tag = detailInfo;

				// レポートフッタ
				CellInfo footerInfo = new CellInfo();
				footerInfo.ID = "レポートフッタ";
				footerInfo.CellPosition.StartRowIndex = 2;
				footerInfo.CellPosition.StartColumnIndex = 0;
				footerInfo.CellPosition.EndRowIndex = 2;
				footerInfo.CellPosition.EndColumnIndex = 1;
				footerInfo.CellPosition.RangeCell = true;
				footerInfo.InfoKind = InfoKind.SectionFooterCell;
				TreeNode footerNode = new TreeNode();
				footerNode.Text = footerInfo.ID;
				footerNode.ImageIndex = footerNode.SelectedImageIndex = 2;
				footerNode.Tag = footerInfo;
				sheetTreeNode.Nodes.Add(headerNode);
				sheetTreeNode.Nodes.Add(detailNode);
				sheetTreeNode.Nodes.Add(footerNode);
			}

			// BeginUpdate and EndUpdate batch the repaint while the new tree replaces the old one.
			this.treeView.BeginUpdate();
			this.treeView.Nodes.Clear();
			this.treeView.Nodes.Add(bookTreeNode);
			this.treeView.ExpandAll();
			this.treeView.EndUpdate();
			this.treeView.Focus();
			// Selecting the book loads it into the property grid through AfterSelect. The undo
			// history is then dropped, because its records point at nodes that are no longer in
			// the tree.
			this.treeView.SelectedNode = this.treeView.Nodes[0];
			ClearUndo();
			OnEditModified();
		}

		/// <summary>
		/// CellInfo指定
		/// </summary>
		/// <param name="cells">Cellシート情報</param>
		public void SetCellInfos(Cells cells)
		{
			// Builds the tree from cells.BookInfo through GetNode, which recurses into each
			// CellInfoes list. The CellInfo objects themselves become the node Tags, so later
			// edits change them in place.
			this.treeView.BeginUpdate();
			this.treeView.Nodes.Clear();
			this.treeView.Nodes.Add(GetNode(cells.BookInfo, cells.BookInfo.InfoKind));
			this.treeView.ExpandAll();
			this.treeView.EndUpdate();
			this.treeView.SelectedNode = this.treeView.Nodes[0];
			// cells is replaced only after the tree is built; later reads of ReportType,
			// DataSource and FileType come from the new object.
			this.cells = cells;
			ClearUndo();
			OnEditModified();
		}

		/// <summary>
		/// CellInfo取得
		/// </summary>
		/// <returns>Cell情報</returns>
		public Cells GetCellInfos()
		{
			// Rewrites each CellInfoes list from the current tree order through GetCellInfo, so
			// moves and deletions in the tree reach the result. With cells null, a fresh Cells
			// wraps the book; otherwise the existing object is updated and returned. A first tree
			// node must exist.
			if (cells == null)
			{
				Cells newCells = new Cells();
				newCells.BookInfo = this.GetCellInfo(this.treeView.Nodes[0]);
				return newCells;
			}

			cells.BookInfo = this.GetCellInfo(this.treeView.Nodes[0]);

			return this.cells;
		}

		/// <summary>
		/// CellInfoに対してのDataSetを定義
		/// </summary>
		public void SetDataset(DataSet dataSet)
		{
			// Stores the data set in cells and, through CallRecursive, in the CellValue of every
			// node's CellInfo. With cells null nothing changes, not even the nodes.
			if (cells != null)
			{
				cells.DataSource = dataSet;
				TreeNodeCollection treeNodeCollection = this.treeView.Nodes;
				foreach (TreeNode treeNode in treeNodeCollection)
					CallRecursive(treeNode, dataSet);
			}
		}

		/// <summary>
		/// Depth-first over the node and its subtree; every Tag must be a CellInfo, or the cast
		/// fails.
		/// </summary>
		private void CallRecursive(TreeNode treeNode, DataSet dataSet)
		{
			// 再帰される
			CellInfo cellInfo = (CellInfo)treeNode.Tag;
			cellInfo.CellValue.DataSource = dataSet;
			foreach (TreeNode childTreeNode in treeNode.Nodes)
				CallRecursive(childTreeNode, dataSet);
		}

		// ノードを移動する操作
		public void MoveNode(TreeNode parentNode, int index, TreeNode node)
		{
			// Removing the node first shifts its later siblings down by one, so a target index
			// past the node's own place is lowered to match. Example: node at 1, index 3 becomes
			// 2; index 2 becomes 1, the same place, so nothing is recorded.
			if (node.Parent == parentNode)
			{
				if (index > node.Index)
				{
					index--;
					if (index == node.Index)
						return;
				}
			}

			// 移動はInsert、RemoveをMoveフラグで組み合わせ
			RemoveNode(node.Parent, node.Index, node);
			InsertNode(parentNode, index, node);

			// RemoveNode and then InsertNode leave the Remove record second to last and the Insert
			// record last. With both flagged, Undo reverses the insert first, then the remove.
			this.undoList[this.undoList.Count - 2].Move = true;
			this.undoList[this.undoList.Count - 1].Move = true;
		}

		// ノードを挿入する操作
		public void InsertNode(TreeNode parentNode, int index, TreeNode node)
		{
			// The step is recorded before the tree changes, and any new step drops the redo
			// history. index must lie between 0 and the parent's child count, as Nodes.Insert
			// requires.
			UndoRec undoRec = new UndoRec();
			undoRec.Operation = Operation.Insert;
			undoRec.ParentNode = parentNode;
			undoRec.Index = index;
			undoRec.Node = node;
			undoRec.oldCellInfo = null;
			undoRec.newCellInfo = null;
			undoRec.Move = false;
			this.undoList.Add(undoRec);
			if (this.redoList.Count > 0)
				this.redoList.Clear();

			parentNode.Nodes.Insert(index, node);
			OnEditModified();
		}

		// ノードを削除する操作
		public void RemoveNode(TreeNode parentNode, int index, TreeNode node)
		{
			// The record keeps the node object itself, so Undo reinserts the same node with its
			// whole subtree. RemoveAt works only from index, which must be the node's current
			// index under parentNode.
			UndoRec undoRec = new UndoRec();
			undoRec.Operation = Operation.Remove;
			undoRec.ParentNode = parentNode;
			undoRec.Index = index;
			undoRec.Node = node;
			undoRec.oldCellInfo = null;
			undoRec.newCellInfo = null;
			undoRec.Move = false;
			this.undoList.Add(undoRec);
			if (this.redoList.Count > 0)
				this.redoList.Clear();

			parentNode.Nodes.RemoveAt(index);
			OnEditModified();
		}

		// コントロールの変更を適用する処理（専用）
		public void ModifyProperty()
		{
			// Needs a selected node whose CellInfo is shown in the property grid. The before-state
			// is the oldCellInfo snapshot and the after-state a fresh clone, so later edits to the
			// live object do not change the record.
			TreeNode selectNode = this.treeView.SelectedNode;
			UndoRec undoRec = new UndoRec();
			undoRec.Operation = Operation.Modify;
			undoRec.ParentNode = selectNode.Parent;
			undoRec.Index = selectNode.Index;
			undoRec.Node = selectNode;
			undoRec.oldCellInfo = this.oldCellInfo;
			undoRec.newCellInfo = (CellInfo)((CellInfo)this.propertyGrid.SelectedObject).Clone();
			undoRec.Move = false;
			this.undoList.Add(undoRec);
			if (this.redoList.Count > 0)
				this.redoList.Clear();

			// The new clone becomes the next before-state, so consecutive edits chain: A to B,
			// then B to C.
			this.oldCellInfo = undoRec.newCellInfo;
			OnEditModified();
		}

		/// <summary>
		/// アンドゥ
		/// </summary>
		public void Undo()
		{
			// Takes the newest record, or two when it is flagged as part of a move. A move undone
			// this way first removes the inserted node, then puts it back at its old parent and
			// index.
			if (this.undoList.Count == 0)
				return;
			int recordCount = this.undoList[this.undoList.Count - 1].Move ? 2 : 1;
			for (int i = recordCount; i > 0; i--)
			{
				UndoRec undoRec = this.undoList[this.undoList.Count - 1];
				switch (undoRec.Operation)
				{
					case Operation.Insert:
						undoRec.ParentNode.Nodes.RemoveAt(undoRec.Index);
						break;
					case Operation.Remove:
						undoRec.ParentNode.Nodes.Insert(undoRec.Index, undoRec.Node);
						break;
					case Operation.Modify:
						// The node to update is found by the screen position of the recorded node.
						// When no node is found there, the Tag stays as it is, but the record
						// still moves to the redo list.
						TreeNode treeNode = this.treeView.GetNodeAt(undoRec.Node.Bounds.Location);
						if (treeNode != null)
						{
							// The stored CellInfo becomes both the node's Tag and the grid's
							// object, and its ID restores the node text.
							treeNode.Tag = undoRec.oldCellInfo;
							treeNode.Text = undoRec.oldCellInfo.ID;
							this.treeView.SelectedNode = treeNode;
							this.propertyGrid.SelectedObject = undoRec.oldCellInfo;
						}
						break;
				}
				// Each record goes to the end of redoList, so a move pair lands there reversed,
				// remove last, and Redo replays the remove before the insert.
				undoList.Remove(undoRec);
				redoList.Add(undoRec);
			}
			OnEditModified();
		}

		/// <summary>
		/// リドゥ
		/// </summary>
		public void Redo()
		{
			if (this.redoList.Count == 0)
				return;
			// Mirror of Undo: inserts and removes are reapplied in the order they were first done,
			// and Modify restores the after-state clone.
			int recordCount = this.redoList[this.redoList.Count - 1].Move ? 2 : 1;
			for (int i = recordCount; i > 0; --i)
			{
				UndoRec undoRec = this.redoList[this.redoList.Count - 1];
				switch (undoRec.Operation)
				{
					case Operation.Insert:
						undoRec.ParentNode.Nodes.Insert(undoRec.Index, undoRec.Node);
						break;
					case Operation.Remove:
						undoRec.ParentNode.Nodes.RemoveAt(undoRec.Index);
						break;
					case Operation.Modify:
						TreeNode treeNode = treeView.GetNodeAt(undoRec.Node.Bounds.Location);
						if (treeNode != null)
						{
							treeNode.Tag = undoRec.newCellInfo;
							treeNode.Text = undoRec.newCellInfo.ID;
							this.treeView.SelectedNode = treeNode;
							this.propertyGrid.SelectedObject = undoRec.newCellInfo;
						}
						break;
				}
				redoList.Remove(undoRec);
				undoList.Add(undoRec);
			}
			OnEditModified();
		}

		/// <summary>
		/// アンドゥバッファ消去
		/// </summary>
		public void ClearUndo()
		{
			// Called whenever the tree is replaced, since the old records point at nodes that are
			// no longer in it.
			this.undoList.Clear();
			this.redoList.Clear();
		}

		/// <summary>
		/// 削除
		/// </summary>
		public void Delete()
		{
			// Acts only while the tree has focus, and never on the root or on a node whose
			// InfoKind is RootCell or lower; removeButton_Click makes no kind check.
			if (this.treeView.Focused && this.treeView.SelectedNode != null)
			{
				TreeNode treeNode = this.treeView.SelectedNode;
				if (treeNode.Parent != null && ((CellInfo)treeNode.Tag).InfoKind > InfoKind.RootCell)
					this.RemoveNode(treeNode.Parent, treeNode.Index, treeNode);
			}
		}

		/// <summary>
		/// F5が押された時の処理
		/// </summary>
		/// <param name="dropDataArray"></param>
		public void SetData(DropData[] dropDataArray)
		{
			// Drag開始位置によってはdropData.Length=0になる
			if ((dropDataArray != null) && (dropDataArray.Length != 0))
			{
				// Each drop item that yields a CellInfo is added on its own, so one call can push
				// several undo records.
				foreach (DropData dropData in dropDataArray)
				{
					// GetDropDataCellInfo may show a dialog and returns null when it is not
					// confirmed; that item is then skipped.
					CellInfo cellInfo = this.GetDropDataCellInfo(dropData);
					if (cellInfo != null)
					{
						cellInfo.CellType = dropData.cellType;

						// ブック
						TreeNode bookTreeNode = this.treeView.Nodes[0];
						CellInfo bookCellInfo = (CellInfo)bookTreeNode.Tag;
						// For each item added, the book is renamed after the latest Excel file
						// name, without its extension.
						bookCellInfo.ID = Path.GetFileNameWithoutExtension(this.excelFileName);
						bookTreeNode.Text = Path.GetFileNameWithoutExtension(this.excelFileName);

						// シート/データ
						if (this.dropTreeNode == null)
							this.dropTreeNode = bookTreeNode.FirstNode;

						// Simpleの場合
						TreeNode treeNode = GetNode(cellInfo, 2);
						// In insert mode the node goes before the drop node as its sibling.
						// Otherwise it is appended under the drop node, or under that node's
						// parent when the drop node is a single, non-range Cell.
						if (insertMode == true)
						{
							this.InsertNode(this.dropTreeNode.Parent, this.dropTreeNode.Index, treeNode);
							treeNode.Expand();
							this.treeView.SelectedNode = treeNode;
						}
						else
						{
							CellInfo dropCellInfo = (CellInfo)this.dropTreeNode.Tag;
							// A sheet that receives data takes the Excel sheet name as its ID,
							// node text and SheetName.
							if (dropCellInfo.InfoKind == InfoKind.RootCell)
							{
								dropCellInfo.ID = this.excelSheetName;
								dropCellInfo.SheetName = this.excelSheetName;
								this.dropTreeNode.Text = this.excelSheetName;
							}
							TreeNode sheetTreeNode = this.dropTreeNode;
							if (!((CellInfo)sheetTreeNode.Tag).CellPosition.RangeCell &&
								((CellInfo)sheetTreeNode.Tag).InfoKind == InfoKind.Cell)
							{
								sheetTreeNode = this.dropTreeNode.Parent;
							}
							this.InsertNode(sheetTreeNode, this.dropTreeNode.Nodes.Count, treeNode);
							sheetTreeNode.Expand();
							this.treeView.SelectedNode = sheetTreeNode;
						}
						this.propertyGrid.Refresh();
					}
				}
			}
		}

		// 子の追加
		private void addChildButton_Click(object sender, System.EventArgs e)
		{
			// Image index decides the node's role here: 0 for the book, 1 for a sheet in a section
			// report, and 2 for cell and section nodes.
			TreeNode selectNode = this.treeView.SelectedNode;
			if (selectNode == null)
				return;

			// ブックはシートを1つしか持たない
			if (selectNode.ImageIndex == 0)
			{
				// The book accepts a sheet only while it has no child yet; a sibling of the book
				// also blocks the add.
				if (selectNode.NextNode != null || selectNode.FirstNode != null)
					return;
			}

			// セクション範囲のセルデータは子を持たさない
			if (selectNode.ImageIndex == 2)
			{
				// A single-cell data node cannot have children; range nodes can.
				if (!((CellInfo)selectNode.Tag).CellPosition.RangeCell)
					return;
			}

			// セクションレポートの場合　いくつ追加するのか　子が2つの場合は色々追加する
			if (this.cells.ReportType == ReportType.SectionReport)
			{
				// A sheet in a section report holds at most three sections; below that,
				// AddSectionNode picks which one to add.
				if (selectNode.ImageIndex == 1 && selectNode.Nodes.Count == 3)
					return;

				if (selectNode.ImageIndex == 1)
				{
					AddSectionNode(selectNode);
					return;
				}
			}

			CellInfo cellInfo = new CellInfo();
			// Under the book a new sheet of kind RootCell is added; under any other node, a new
			// Cell item that shares the current data set.
			cellInfo.ID = (selectNode.ImageIndex == 0) ? "新しいシート" : "新しい項目";
			cellInfo.InfoKind = (selectNode.ImageIndex == 0) ? InfoKind.RootCell : InfoKind.Cell;

			if (cellInfo.InfoKind == InfoKind.Cell)
				cellInfo.CellValue.DataSource = this.cells.DataSource;

			TreeNode treeNode = new TreeNode();
			treeNode.Text = cellInfo.ID;
			treeNode.ImageIndex = treeNode.SelectedImageIndex = cellInfo.InfoKind;
			treeNode.Tag = cellInfo;

			this.InsertNode(selectNode, selectNode.Nodes.Count, treeNode);
			selectNode.Expand();
			// The selection stays on the parent, not on the new child.
			this.treeView.SelectedNode = selectNode;
		}

		// セクションを追加
		private void AddSectionNode(TreeNode selectNode)
		{
			// With no section or one section present, the user picks the kind in
			// SectionTypeDialog, which is told the kind already used, or 0 when there is none;
			// Cancel leaves the tree unchanged. With two present, the missing kind is derived:
			// kinds 2, 3 and 4 sum to 9, so existing 2 and 4 leave 9 - 6 = 3.
			int kind = 2;
			switch (selectNode.Nodes.Count)
			{
				case 1:
				case 0:
					SectionTypeDialog dialog = new SectionTypeDialog();
					dialog.SetEnable(selectNode.Nodes.Count == 1 ? ((CellInfo)selectNode.Nodes[0].Tag).InfoKind : 0);
					if (dialog.ShowDialog() == DialogResult.Cancel)
						return;
					kind = dialog.SectionType;
					break;
				case 2:
					int firstSectionKind = ((CellInfo)selectNode.Nodes[0].Tag).InfoKind;
					int secondSectionKind = ((CellInfo)selectNode.Nodes[1].Tag).InfoKind;
					kind = 9 - (firstSectionKind + secondSectionKind);
					break;
				default:
					return;
			}

			CellInfo cellInfo = new CellInfo();
			if (kind == 2)
				cellInfo.ID = "明細";
			else if (kind == 3)
				cellInfo.ID = "レポートヘッダ";
			else
				cellInfo.ID = "レポートフッタ";

			// Kind 3 gives row 3 - 3 = 0, kind 2 gives 2 - 1 = 1, and kind 4 gives (4 - 3) * 2 = 2,
			// the rows Clear gives them. Columns always span 0 to 1.
			cellInfo.CellPosition.StartRowIndex = kind == 2 ? kind - 1 : (kind - 3) * 2;
			cellInfo.CellPosition.StartColumnIndex = 0;
			cellInfo.CellPosition.EndRowIndex = kind == 2 ? kind - 1 : (kind - 3) * 2;
			cellInfo.CellPosition.EndColumnIndex = 1;
			cellInfo.CellPosition.RangeCell = true;
			cellInfo.InfoKind = kind;

			if (cellInfo.InfoKind == InfoKind.Cell)
				cellInfo.CellValue.DataSource = this.cells.DataSource;

			TreeNode treeNode = new TreeNode();
			treeNode.Text = cellInfo.ID;
			// Section nodes always use image 2, whatever their kind.
			treeNode.ImageIndex = treeNode.SelectedImageIndex = 2;
			treeNode.Tag = cellInfo;

			this.InsertNode(selectNode, selectNode.Nodes.Count, treeNode);
			selectNode.Expand();
			this.treeView.SelectedNode = selectNode;
		}

		// 上に移動
		private void moveUpButton_Click(object sender, System.EventArgs e)
		{
			// Three cases. A sheet under the book swaps with the previous sheet. In SimpleGrid, a
			// cell moves into a previous range sibling as its last child, or before a previous
			// single-cell sibling, or, when it is first inside a nested range, out to just above
			// that range. In section reports it only swaps with the previous sibling.
			TreeNode treeNode = this.treeView.SelectedNode;
			if (treeNode == null || treeNode.Parent == null)
				return;

			if (treeNode.Parent.Parent == null)
			{
				// シートの場合
				if (treeNode.PrevNode != null)
				{
					TreeNode prevTreeNode = treeNode.PrevNode;
					this.MoveNode(prevTreeNode.Parent, prevTreeNode.Index, treeNode);
				}
			}
			else
			{
				if (this.cells.ReportType == ReportType.SimpleGrid)
				{
					if (treeNode.PrevNode != null)
					{
						bool dataCell = ((CellInfo)treeNode.PrevNode.Tag).CellPosition.RangeCell;
						TreeNode parentTreeNode = dataCell ? treeNode.PrevNode : treeNode.PrevNode.Parent;
						// Example: a previous single-cell sibling at index 2 gives MoveNode index
						// 2, and the node lands before it.
						this.MoveNode(parentTreeNode, dataCell ? parentTreeNode.Nodes.Count : treeNode.PrevNode.Index, treeNode);
					}
					else
					{
						if (treeNode.Parent.Parent.Parent != null)
						{
							TreeNode parentTreeNode = treeNode.Parent;
							// parentTreeNode.Index is the parent's own index in the grandparent,
							// so the node ends up just above its former parent.
							this.MoveNode(parentTreeNode.Parent, parentTreeNode.Index, treeNode);
						}
					}
				}
				else
				{
					if (treeNode.PrevNode != null)
					{
						TreeNode parentTreeNode = treeNode.Parent;
						this.MoveNode(parentTreeNode, treeNode.PrevNode.Index, treeNode);
					}
				}
			}
			this.treeView.SelectedNode = treeNode;
		}

		// 下に移動
		private void moveDownButton_Click(object sender, System.EventArgs e)
		{
			// Mirror of moveUpButton_Click. Indexes are one past the target because MoveNode
			// lowers indexes past the node's own place: a node at 0 whose next sibling is at 1
			// gets index 2, lowered to 1, so the two swap.
			TreeNode treeNode = this.treeView.SelectedNode;
			if (treeNode == null || treeNode.Parent == null)
				return;

			if (treeNode.Parent.Parent == null)
			{
				// シートの場合
				if (treeNode.NextNode != null)
				{
					TreeNode nextTreeNode = treeNode.NextNode;
					this.MoveNode(nextTreeNode.Parent, nextTreeNode.Index + 1, treeNode);
				}
			}
			else
			{
				if (this.cells.ReportType == ReportType.SimpleGrid)
				{
					// データの場合
					if (treeNode.NextNode != null)
					{
						bool dataCell = ((CellInfo)treeNode.NextNode.Tag).CellPosition.RangeCell;
						TreeNode parentTreeNode = dataCell ? treeNode.NextNode : treeNode.NextNode.Parent;
						// A next sibling that is a range receives the node as its first child.
						this.MoveNode(parentTreeNode, dataCell ? 0 : treeNode.NextNode.Index + 1, treeNode);
					}
					else
					{
						if (treeNode.Parent.Parent.Parent != null)
						{
							TreeNode parentTreeNode = treeNode.Parent;
							// parentTreeNode.Index + 1 puts the node just below its former parent
							// range in the grandparent.
							this.MoveNode(parentTreeNode.Parent, parentTreeNode.Index + 1, treeNode);
						}
					}
				}
				else
				{
					if (treeNode.NextNode != null)
					{
						TreeNode parentTreeNode = treeNode.Parent;
						this.MoveNode(parentTreeNode, treeNode.NextNode.Index + 1, treeNode);
					}
				}
			}
			this.treeView.SelectedNode = treeNode;
		}

		// 子の削除
		private void removeButton_Click(object sender, System.EventArgs e)
		{
			// Unlike Delete, this removes any node that has a parent, whatever its kind and
			// whether or not the tree has focus. The button and menu item are disabled in
			// AfterSelect instead.
			if (this.treeView.SelectedNode != null)
			{
				TreeNode treeNode = this.treeView.SelectedNode;
				if (treeNode.Parent != null)
					this.RemoveNode(treeNode.Parent, treeNode.Index, treeNode);
			}
		}

		// ノードが選択された時
		private void treeView_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
		{
			// Shows the node's CellInfo in the grid and stores a clone of it for the next
			// ModifyProperty.
			TreeNode selectNode = this.treeView.SelectedNode;
			this.propertyGrid.SelectedObject = selectNode == null ? null : selectNode.Tag;
			this.oldCellInfo = selectNode == null ? null : (CellInfo)((CellInfo)selectNode.Tag).Clone();

			int kind = selectNode == null ? 0 : ((CellInfo)selectNode.Tag).InfoKind;
			// Add child is off for a node without a parent and for kinds above 3. Move up or down
			// is on when there is a sibling in that direction, or when the node is at least three
			// levels deep, where the move handlers can lift it out of its parent. Remove is off
			// for the root and for kind 1.
			this.addChildButton.Enabled = selectNode != null && selectNode.Parent != null && !(kind > 3);
			this.moveUpButton.Enabled = selectNode != null && selectNode.Parent != null &&
				(selectNode.PrevNode != null || selectNode.Parent.Parent != null && selectNode.Parent.Parent.Parent != null);
			this.moveDownButton.Enabled = selectNode != null && selectNode.Parent != null && 
				(selectNode.NextNode != null || selectNode.Parent.Parent != null && selectNode.Parent.Parent.Parent != null);

			// ブックは削除できない
			this.removeButton.Enabled = selectNode != null && (selectNode.Parent != null && !(kind == 1));
			// The context menu items copy the toolbar states, since both call the same handlers.
			this.addChildMenuItem.Enabled = this.addChildButton.Enabled;
			this.moveUpMenuItem.Enabled = this.moveUpButton.Enabled;
			this.moveDownMenuItem.Enabled = this.moveDownButton.Enabled;
			this.removeMenuItem.Enabled = this.removeButton.Enabled;
		}

		private void treeView_MouseDown(object sender, MouseEventArgs e)
		{
			// A right click first selects the node under the pointer, so the context menu's
			// commands act on that node.
			if (e.Button == MouseButtons.Right)
			{
				TreeNode node = this.treeView.GetNodeAt(e.Location);
				if (node != null)
					this.treeView.SelectedNode = node;
			}
		}

		// プロパティが変更された時
		private void propertyGrid_PropertyValueChanged(object s, System.Windows.Forms.PropertyValueChangedEventArgs e)
		{
			// Mono's grid passes the new value as OldValue: the value before the edit is then read from oldCellInfo.
			if (this.oldCellInfo != null && Equals(e.OldValue, e.ChangedItem.Value))
				e = new PropertyValueChangedEventArgs(e.ChangedItem, ValueBefore(e.ChangedItem));

			// A new ID is copied into the node text.
			if (e.ChangedItem.Label == "ID")
				this.treeView.SelectedNode.Text = (string)e.ChangedItem.Value;

			// If the edit leaves any index of the cell position negative, the whole position is
			// rolled back to the old value. Each index edited alone, and a repeat length below 1,
			// is rolled back the same way.
			if (e.ChangedItem.Label == "セル位置")
			{
				CellInfo cellInfo = (CellInfo)this.propertyGrid.SelectedObject;
				if (cellInfo.CellPosition.StartColumnIndex < 0 ||
					cellInfo.CellPosition.StartRowIndex < 0 ||
					cellInfo.CellPosition.EndColumnIndex < 0 ||
					cellInfo.CellPosition.EndRowIndex < 0)
				{
					((CellInfo)this.propertyGrid.SelectedObject).CellPosition = (Design.CellPosition)e.OldValue;
				}
			}

			// Example: entering -1 for 開始行番号 puts e.OldValue back into StartRowIndex.
			if (e.ChangedItem.Label == "開始行番号" && (int)e.ChangedItem.Value < 0)
				((CellInfo)this.propertyGrid.SelectedObject).CellPosition.StartRowIndex = (int)e.OldValue;
			if (e.ChangedItem.Label == "開始列番号" && (int)e.ChangedItem.Value < 0)
				((CellInfo)this.propertyGrid.SelectedObject).CellPosition.StartColumnIndex = (int)e.OldValue;
			if (e.ChangedItem.Label == "終了行番号" && (int)e.ChangedItem.Value < 0)
				((CellInfo)this.propertyGrid.SelectedObject).CellPosition.EndRowIndex = (int)e.OldValue;
			if (e.ChangedItem.Label == "終了列番号" && (int)e.ChangedItem.Value < 0)
				((CellInfo)this.propertyGrid.SelectedObject).CellPosition.EndColumnIndex = (int)e.OldValue;
			if (e.ChangedItem.Label == "繰返し")
			{
				CellInfo cellInfo = (CellInfo)this.propertyGrid.SelectedObject;
				if (cellInfo.RepeatInfo.RepeatLength < 1)
					((CellInfo)this.propertyGrid.SelectedObject).RepeatInfo = (RepeatInfo)e.OldValue;
			}
			if (e.ChangedItem.Label == "繰返し間隔" && (int)e.ChangedItem.Value < 1)
				((CellInfo)this.propertyGrid.SelectedObject).RepeatInfo.RepeatLength = (int)e.OldValue;

			// The Modify record is taken after the rollbacks, so it never holds a rejected value.
			ModifyProperty();
			this.propertyGrid.Refresh();
		}

		// The value of a grid item (a property of the item, or of one of its properties) in a copy of oldCellInfo,
		// so that a value put back is not shared with the undo record.
		private object ValueBefore(GridItem item)
		{
			// Recurses while the parent item is itself a property. For a nested item such as a row
			// index under セル位置, the parent's value is first read from a clone of oldCellInfo, then
			// the item's own property from that value.
			return item.PropertyDescriptor.GetValue(item.Parent.GridItemType == GridItemType.Property ? ValueBefore(item.Parent) : this.oldCellInfo.Clone());
		}

		// ノードのラベル編集後
		private void treeView_AfterLabelEdit(object sender, NodeLabelEditEventArgs e)
		{
			// ModifyProperty runs after the new label is copied into the ID, so the record holds the
			// new name. A null label means the edit was cancelled and the ID is kept.
			CellInfo cellInfo = (CellInfo)this.treeView.SelectedNode.Tag;
			if (e.Label != null)
				cellInfo.ID = e.Label;
			ModifyProperty();

			this.propertyGrid.Refresh();
		}

		private void treeView_DoubleClick(object sender, System.EventArgs e)
		{
			// A double click, like F2, starts label editing; treeView_AfterLabelEdit then records
			// the rename.
			TreeNode selectNode =  this.treeView.SelectedNode;
			if (selectNode != null)
				selectNode.BeginEdit();
		}

		private void treeView_KeyUp(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			TreeNode selectNode =  this.treeView.SelectedNode;
			switch (e.KeyCode)
			{
				case Keys.F2:
					if (selectNode != null)
						selectNode.BeginEdit();
					break;
				case Keys.Delete:
					// The key acts only while the tree itself has focus.
					if (this.treeView.Focused)
						this.Delete();
					break;
			}
		}

		// エレメントドラッグ開始
		private void treeView_ItemDrag(object sender, System.Windows.Forms.ItemDragEventArgs e)
		{
			// The TreeNode itself is the drag data; DragEnter, DragOver and DragDrop recognise it
			// by the TreeNode type name.
			this.DoDragDrop(e.Item, DragDropEffects.Move);
		}

		// ドラッグエンター
		private void treeView_DragEnter(object sender, System.Windows.Forms.DragEventArgs e)
		{
			// Three kinds of data are told apart: a tree node to move, Excel data offered as Link
			// or DataInterchangeFormat to copy, and anything else, which gets no effect.
			// dropTreeNode is reset, so a drop with no DragOver before it does nothing.
			this.treeView.Focus();
			this.dropTreeNode = null;
			e.Effect = DragDropEffects.None;
			if (e.Data.GetDataPresent(typeof(TreeNode).FullName, false))
			{
				e.Effect = DragDropEffects.Move;
				TreeNode sourceNode = (TreeNode)e.Data.GetData(typeof(TreeNode));
				dropLabel.Text = sourceNode.Text;
			}
			else if(e.Data.GetDataPresent("Link") || e.Data.GetDataPresent("DataInterchangeFormat"))
			{
				// Excelからのドラッグ
				this.OnTemplateEditorDragEnter();
				DropData dropData = ExcelDrop.GetDropData(e);
				e.Effect = DragDropEffects.Copy;
				// Bit 4 of KeyState switches to a variable import, and the label then shows the
				// keyword.
				if ((e.KeyState & 4) == 4)
				{
					dropLabel.ForeColor = Color.Green;
					dropLabel.Text = string.Format("変数指定({0})", this.keyword);
				}
				else
				{
					dropLabel.ForeColor = Color.Blue;
					dropLabel.Text = dropData.cell;
				}
			}
			else
			{
				return;
			}
			// The label is hidden and brought to the front here; DragOver shows it next to the
			// pointer.
			this.dropLabel.ForeColor = Color.Blue;
			this.dropLabel.Visible = false;
			this.dropLabel.BringToFront();
		}
 
		private void treeView_DragOver(object sender, System.Windows.Forms.DragEventArgs e)
		{
			// Runs on each pointer move during a drag. It scrolls near an edge, picks the target
			// node, decides between inserting before the target and dropping onto it, and shows
			// the result through the selection or the insert mark.
			if (!e.Data.GetDataPresent(typeof(TreeNode).FullName, false) &&
				!e.Data.GetDataPresent("Link") && !e.Data.GetDataPresent("DataInterchangeFormat"))
			{
				return;
			}

			// ターゲットノードを決める
			Point p = this.treeView.PointToClient(new Point(e.X, e.Y));
			// p is in tree client coordinates. Within 6 pixels of the top or bottom, the tree
			// scrolls one line, through SendInProcess under Mono and SendMessage elsewhere.
			if (p.Y < scrollMargin)
			{
				if (!SendInProcess(this.treeView.Handle, WM_VSCROLL, (IntPtr)SB_LINEUP))
					SendMessage(this.treeView.Handle, WM_VSCROLL, (IntPtr)SB_LINEUP, (IntPtr)0);
			}
			else if (p.Y > this.treeView.Bounds.Height - scrollMargin)
			{
				if (!SendInProcess(this.treeView.Handle, WM_VSCROLL, (IntPtr)SB_LINEDOWN))
					SendMessage(this.treeView.Handle, WM_VSCROLL, (IntPtr)SB_LINEDOWN, (IntPtr)0);
			}

			TreeNode targetNode = this.treeView.GetNodeAt(p);
			// Over empty space the target is the book's last child, so a drop below the nodes
			// lands on the last sheet; with no sheet at all, nothing happens.
			if (targetNode == null)
			{
				// 空白の時はシートの子供の最後に挿入する
				if (this.treeView.Nodes.Count > 0 && this.treeView.Nodes[0].Nodes.Count > 0)
					targetNode =  this.treeView.Nodes[0].Nodes[this.treeView.Nodes[0].Nodes.Count - 1];
				if (targetNode == null)
					return;
			}

			this.dropTreeNode = targetNode;

			this.insertMode = false;
			// Both are reset on every move. A target without a parent, the book, keeps the effect
			// None.
			this.effect = DragDropEffects.None;

			// ドロップノードがExcelドラッグでの形式かどうかを判断する
			if (targetNode.Parent != null)
			{
				// For a node drag, a sheet (a source whose parent has no parent) can only go
				// before another sheet, and only from the top third of that sheet's row. Any other
				// node may go anywhere except onto its own descendants; dropping it on itself
				// passes here and is ignored in DragDrop.
				if (e.Data.GetDataPresent(typeof(TreeNode).FullName, false))
				{
					// ノードドラッグの場合
					TreeNode sourceNode = (TreeNode)e.Data.GetData(typeof(TreeNode));

					// データの項目ノードの移動は挿入場所はデータ項目はだめ
					if (sourceNode.Parent.Parent == null)
					{
						// シートを移動する場所はシートでないとだめ
						if (targetNode.Parent.Parent == null)
						{
							// Example: a row at Y 40 with height 18 gives 40 + 6 = 46, so pointer
							// Y from 40 to 45 means inserting before the row.
							if (p.Y < targetNode.Bounds.Y + targetNode.Bounds.Height / 3)
							{
								this.effect = DragDropEffects.Move;
								this.insertMode = true;
							}
						}
					}
					else
					{
						// 自分の子供にはドロップできない
						if (!IsChildNode(targetNode, sourceNode))
							this.effect = DragDropEffects.Move;

						// データの挿入ルート or ドロップルール
						if (this.effect == DragDropEffects.Move && targetNode.Parent.Parent != null)
						{
							// For node and Excel drags alike, inserting before the target only
							// happens below sheet level; on a sheet, the new node is added as a
							// child.
							if (p.Y < targetNode.Bounds.Y + targetNode.Bounds.Height / 3)
								this.insertMode = true;
						}
					}
				}
				else
				{
					// Excelドラッグの場合
					this.effect = DragDropEffects.Copy;

					// データの挿入ルート or ドロップルール
					if (targetNode.Parent.Parent != null)
					{
						if (p.Y < targetNode.Bounds.Y + targetNode.Bounds.Height / 3)
							insertMode = true;
					}

					// 最近選択したデータを記憶しておく
					if (excelFileName != ExcelDrop.GetDropData(e).fileName)
						excelFileName = ExcelDrop.GetDropData(e).fileName;
					// The sheet name, like the file name above, is kept to name the sheet and the
					// book when the drop is imported.
					if (excelSheetName != ExcelDrop.GetDropData(e).sheetName)
						excelSheetName = ExcelDrop.GetDropData(e).sheetName;

					if ((e.KeyState & 4) == 4)
					{
						dropLabel.ForeColor = Color.Green;
						dropLabel.Text = string.Format("変数指定({0})", keyword);
					}
					else
					{
						this.dropLabel.ForeColor = Color.Blue;
						this.dropLabel.Text = ExcelDrop.GetDropData(e).cell;
					}
				}
			}

			// The label trails the pointer by 20 pixels to the right and down.
			this.dropLabel.Location = new Point(p.X + 20, p.Y + 20);
			this.dropLabel.Visible = true;

			e.Effect = this.effect;
			// Outside insert mode, the target is highlighted as the selection unless its bounds
			// lie wholly above the visible area. In insert mode the selection is cleared, and the
			// insert mark is drawn before the target instead.
			if (!this.insertMode)
			{
				Rectangle rect = this.dropTreeNode.Bounds;
				if (rect.Y + dropTreeNode.Bounds.Height < 0)
					this.treeView.SelectedNode = null;
				else
					this.treeView.SelectedNode = this.dropTreeNode;
			}
			else
			{
				this.treeView.SelectedNode = null;
			}
			if (!SendInProcess(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0))
				SendMessage(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0,
					this.insertMode ? this.dropTreeNode.Handle : (IntPtr)0);
		}

		// ドロップ成功したとき
		private void treeView_DragDrop(object sender, System.Windows.Forms.DragEventArgs e)
		{
			// Nothing happens unless DragOver chose a target.
			if (this.dropTreeNode == null)
				return;

			if (this.effect != DragDropEffects.None)
			{
				if (e.Data.GetDataPresent(typeof(TreeNode).FullName, false))
				{
					TreeNode sourceNode = (TreeNode)e.Data.GetData(typeof(TreeNode));

					// Dropping a node on itself falls through to the cleanup below.
					if (sourceNode != this.dropTreeNode)
					{
						if (this.insertMode)
						{
							// Moves that insert before the target are allowed anywhere in
							// SimpleGrid, but only among siblings under the same parent in section
							// reports.
							if (cells.ReportType == ReportType.SimpleGrid ||
								(cells.ReportType == ReportType.SectionReport && sourceNode.Parent == this.dropTreeNode.Parent))
							{
								// 他と同様の並列にノードを挿入する（データのみ）
								this.MoveNode(this.dropTreeNode.Parent, this.dropTreeNode.Index, sourceNode);
								sourceNode.Expand();
								this.treeView.SelectedNode = sourceNode;
							}
						}
						else
						{
							// Dropping onto a node, not before it, moves the node only in
							// SimpleGrid, where it becomes the target's last child. Both branches
							// make the same move and differ only in what is selected and expanded.
							if (cells.ReportType == ReportType.SimpleGrid)
							{
								// 挿入はせず、親ノードのデータに対して、追加する形となる
								if (((CellInfo)this.dropTreeNode.Tag).CellPosition.RangeCell)
								{
									// 親がシート
									this.MoveNode(this.dropTreeNode, this.dropTreeNode.Nodes.Count, sourceNode);
									this.dropTreeNode.Expand();
									this.treeView.SelectedNode = this.dropTreeNode;
								}
								else
								{
									// 親がデータ
									this.MoveNode(this.dropTreeNode, this.dropTreeNode.Nodes.Count, sourceNode);
									sourceNode.Expand();
									this.treeView.SelectedNode = sourceNode;
								}
							}
						}
						// Node drops end here and never reach the Excel branch.
						this.dropLabel.Visible = false;
						if (!SendInProcess(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0))
							SendMessage(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0, (IntPtr)0);
						return;
					}
				}
				// Excel data is not read now: the arguments are kept, and the 10 ms timer runs the
				// import in timer_Tick.
				if (e.Data.GetDataPresent("Link") || e.Data.GetDataPresent("DataInterchangeFormat"))
				{
					if (this.dropTreeNode != null)
					{
						// Excelドラッグからのドロップの場合
						this.OnTemplateEditorDropOver();
						this.dragEventArgs = e;
						this.timer.Start();
						return;
					}
				}
			}
			// Reached when no move or import took place: the target is selected and the drag
			// visuals are removed.
			this.treeView.SelectedNode = this.dropTreeNode;
			this.dropLabel.Visible = false;
			if (!SendInProcess(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0))
				SendMessage(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0,(IntPtr)0);
		}

		// ドラッグ終了
		private void treeView_DragLeave(object sender, System.EventArgs e)
		{
			// Restores the target as the selection and removes the label and insert mark.
			// TemplateEditorDropOver is raised even when no target was set.
			if (this.dropTreeNode != null)
			{
				this.treeView.SelectedNode = this.dropTreeNode;
				this.dropLabel.Visible = false;
				if (!SendInProcess(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0))
					SendMessage(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0, (IntPtr)0);
			}
			this.OnTemplateEditorDropOver();
		}

		// ドラッグ＆ドロップによる、Excelからのデータ取り込みを行うタイミング 
		private void timer_Tick(object sender, System.EventArgs e)
		{
			// Stopped first so the import runs once per drop.
			this.timer.Stop();
			// With bit 4 of the drop's KeyState set, ExcelDrop.GetVariableData returns the cells
			// marked with the keyword, and each becomes a single-cell Cell node.
			if ((this.dragEventArgs.KeyState & 4) == 4)
			{
				// ***（任意文字列）を変数として取り込む
				VariableData[] variableData = ExcelDrop.GetVariableData(this.dragEventArgs, this.keyword, deleteKeyword);
				if (variableData != null && variableData.Length > 0)
				{
					// ブック
					TreeNode bookTreeNode = this.treeView.Nodes[0];
					CellInfo bookCellInfo = (CellInfo)bookTreeNode.Tag;
					bookCellInfo.ID = Path.GetFileNameWithoutExtension(this.excelFileName);
					bookTreeNode.Text = Path.GetFileNameWithoutExtension(this.excelFileName);
					// The sheet is renamed only when the drop does not insert before the target.
					if (!this.insertMode)
					{
						CellInfo dropCellInfo = (CellInfo)this.dropTreeNode.Tag;
						if (dropCellInfo.InfoKind == InfoKind.RootCell)
						{
							dropCellInfo.ID = this.excelSheetName;
							dropCellInfo.SheetName = this.excelSheetName;
							this.dropTreeNode.Text = this.excelSheetName;
						}
					}
					this.propertyGrid.Refresh();
					foreach (VariableData data in variableData)
					{
						CellInfo cellInfo = new CellInfo();
						cellInfo.ID = data.name;
						// Variable positions are 1-based and stored 0-based: x 3 and y 5 give
						// column 2 and row 4.
						cellInfo.CellPosition.StartColumnIndex = cellInfo.CellPosition.EndColumnIndex = data.x - 1;
						cellInfo.CellPosition.StartRowIndex = cellInfo.CellPosition.EndRowIndex = data.y - 1;
						cellInfo.CellValue.DataType = 0;
						cellInfo.CellType = (CellType)2;
						cellInfo.InfoKind = InfoKind.Cell;
						cellInfo.CellValue.DataSource = this.cells.DataSource;
						TreeNode treeNode = GetNode(cellInfo, 2);
						// Each variable is placed like a SetData item: before the drop node in
						// insert mode, otherwise under it, or under its parent when the drop node
						// is a single cell.
						if (insertMode == true)
						{
							this.InsertNode(this.dropTreeNode.Parent, this.dropTreeNode.Index, treeNode);
							treeNode.Expand();
						}
						else
						{
							TreeNode sheetTreeNode = this.dropTreeNode;
							// 親がシートでなく、データの場合は、親を優先する
							if (!((CellInfo)sheetTreeNode.Tag).CellPosition.RangeCell &&
								((CellInfo)sheetTreeNode.Tag).InfoKind == InfoKind.Cell)
							{
								sheetTreeNode = this.dropTreeNode.Parent;
							}
							this.InsertNode(sheetTreeNode, this.dropTreeNode.Nodes.Count, treeNode);
							sheetTreeNode.Expand();
							this.treeView.SelectedNode = sheetTreeNode;
						}
					}
				}
				this.dropLabel.Visible = false;
				if (!SendInProcess(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0))
					SendMessage(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0, (IntPtr)0);
			}
			else
			{
				// セルの選択
				DropData dropData = ExcelDrop.GetDropData(this.dragEventArgs);
				if (dropData != null)
				{
					// These two cases add nothing, but the selection and visual cleanup after the
					// branch still run.
					if (dropData.sx == -1 || dropData.sy == -1)
					{
						// 不正な範囲
					}
					else if (dropData.sx == 0 && dropData.ey >= ExcelDrop.XLSX_MAX_ROW)
					{
						// 列単位で範囲選択
					}
					else if (this.cells.ReportType == ReportType.SimpleGrid)
					{
						// ドロップするCellInfoを求める
						SetDropData(dropData);
					}
					else
					{
						// Section reports are built by SetDropData2, which fills sections instead
						// of adding plain cells.
						SetDropData2(dropData);
					}

				}

				this.treeView.SelectedNode = this.dropTreeNode;
				this.dropLabel.Visible = false;
				if (!SendInProcess(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0))
					SendMessage(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0, (IntPtr)0);
			}
		}

		/// <summary>
		/// Same placement as SetData for a single drop: the book takes the Excel file name and a
		/// receiving sheet takes the sheet name. A null CellInfo from an unconfirmed dialog adds
		/// nothing here.
		/// </summary>
		private void SetDropData(DropData dropData)
		{
			// ドロップするCellInfoを求める
			CellInfo cellInfo = this.GetDropDataCellInfo(dropData);
			if (cellInfo != null)
			{
				// ブック
				TreeNode bookTreeNode = this.treeView.Nodes[0];
				CellInfo bookCellInfo = (CellInfo)bookTreeNode.Tag;
				bookCellInfo.ID = Path.GetFileNameWithoutExtension(this.excelFileName);
				bookTreeNode.Text = Path.GetFileNameWithoutExtension(this.excelFileName);

				// ドロップノードを保存する。
				TreeNode treeNode = GetNode(cellInfo, 2);
				if (insertMode == true)
				{
					this.InsertNode(this.dropTreeNode.Parent, this.dropTreeNode.Index, treeNode);
					treeNode.Expand();
					this.treeView.SelectedNode = treeNode;
				}
				else
				{
					CellInfo dropCellInfo = (CellInfo)this.dropTreeNode.Tag;
					if (dropCellInfo.InfoKind == InfoKind.RootCell)
					{
						dropCellInfo.ID = this.excelSheetName;
						dropCellInfo.SheetName = this.excelSheetName;
						this.dropTreeNode.Text = this.excelSheetName;
					}
					TreeNode sheetTreeNode = this.dropTreeNode;
					if (!((CellInfo)sheetTreeNode.Tag).CellPosition.RangeCell &&
						((CellInfo)sheetTreeNode.Tag).InfoKind == InfoKind.Cell)
					{
						sheetTreeNode = this.dropTreeNode.Parent;
					}
					this.InsertNode(sheetTreeNode, this.dropTreeNode.Nodes.Count, treeNode);
					sheetTreeNode.Expand();
					this.treeView.SelectedNode = sheetTreeNode;
				}
				this.propertyGrid.Refresh();
				this.dropLabel.Visible = false;
				if (!SendInProcess(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0))
					SendMessage(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0, (IntPtr)0);
			}
		}

		/// <summary>
		/// Places a drop in a section report. GetDropDataCellInfo2 picks the kind from the drop
		/// node, and GetNode2 either builds a new node or refills the drop node itself when a range
		/// is dropped on something other than a sheet.
		/// </summary>
		private void SetDropData2(DropData dropData)
		{
			// ドロップするCellInfoを求める
			CellInfo cellInfo = this.GetDropDataCellInfo2(dropData);
			CellInfo dropCellInfo = (CellInfo)this.dropTreeNode.Tag;
			if (cellInfo != null)
			{
				// A range dropped on a single Cell node is refused.
				if (cellInfo.InfoKind == InfoKind.Cell &&
					cellInfo.CellPosition.RangeCell &&
					dropCellInfo.InfoKind == InfoKind.Cell &&
					!dropCellInfo.CellPosition.RangeCell)
				{
					return;
				}

				// ブック
				TreeNode bookTreeNode = this.treeView.Nodes[0];
				CellInfo bookCellInfo = (CellInfo)bookTreeNode.Tag;
				bookCellInfo.ID = Path.GetFileNameWithoutExtension(this.excelFileName);
				bookTreeNode.Text = Path.GetFileNameWithoutExtension(this.excelFileName);

				// ドロップノードを保存する。
				TreeNode treeNode = GetNode2(cellInfo, cellInfo.InfoKind);
				if (insertMode == true)
				{
					// In insert mode, only single cells are inserted, before the drop node; a
					// range is not inserted here.
					if (!cellInfo.CellPosition.RangeCell)
						this.InsertNode(this.dropTreeNode.Parent, this.dropTreeNode.Index, treeNode);
					treeNode.Expand();
					this.treeView.SelectedNode = treeNode;
				}
				else
				{
					CellInfo dropCellInfo1 = (CellInfo)this.dropTreeNode.Tag;
					// Dropping on a sheet names the sheet after the Excel sheet and appends the
					// new node, section or cell, as its last child.
					if (dropCellInfo1.InfoKind == InfoKind.RootCell)
					{
						dropCellInfo1.ID = this.excelSheetName;
						dropCellInfo1.SheetName = this.excelSheetName;
						this.dropTreeNode.Text = this.excelSheetName;
						this.InsertNode(this.dropTreeNode, this.dropTreeNode.Nodes.Count, treeNode);
					}
					else
					{
						// On any other node, a range has already refilled the drop node through
						// GetNode2. MoveNode with the node's own parent and index keeps it in
						// place and records a remove and insert pair. A single cell is appended as
						// a child.
						if (cellInfo.CellPosition.RangeCell)
						{
							this.MoveNode(this.dropTreeNode.Parent, this.dropTreeNode.Index, treeNode);
						}
						else
						{
							this.InsertNode(this.dropTreeNode, this.dropTreeNode.Nodes.Count, treeNode);
						}
					}
					treeNode.Expand();
					this.treeView.SelectedNode = treeNode;
				}
				this.propertyGrid.Refresh();
				this.dropLabel.Visible = false;
				if (!SendInProcess(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0))
					SendMessage(this.treeView.Handle, TVM_SETINSERTMARK, (IntPtr)0, (IntPtr)0);
			}
		}

		// ノードを導く（Simple用）
		private TreeNode GetNode(CellInfo cellInfo, int level)
		{
			// Builds a node for cellInfo and, recursively, for its CellInfoes. Kinds above 2 share
			// image 2, and the Tag is the given CellInfo itself, not a copy.
			TreeNode treeNode = new TreeNode();
			treeNode.Text = cellInfo.ID;
			treeNode.ImageIndex = treeNode.SelectedImageIndex = cellInfo.InfoKind > 2 ? 2 : cellInfo.InfoKind;
			treeNode.Tag = cellInfo;
			foreach (CellInfo childCellInfo in cellInfo.CellInfoes)
				treeNode.Nodes.Add(GetNode(childCellInfo, childCellInfo.InfoKind));

			return treeNode;
		}

		// ノードを導く（Section用）
		private TreeNode GetNode2(CellInfo cellInfo, int level)
		{
			// Reuses dropTreeNode when the drop target is not a sheet and the data is a range: its
			// text, image and Tag are overwritten, and the new children are added after any it
			// already has. Otherwise a new node is built, as in GetNode.
			TreeNode treeNode = ((CellInfo)dropTreeNode.Tag).InfoKind == InfoKind.RootCell || !cellInfo.CellPosition.RangeCell ? 
				new TreeNode() : dropTreeNode;

			treeNode.Text = cellInfo.ID;
			treeNode.ImageIndex = treeNode.SelectedImageIndex = cellInfo.InfoKind > 2 ? 2 : cellInfo.InfoKind;
			treeNode.Tag = cellInfo;
			foreach (CellInfo childCellInfo in cellInfo.CellInfoes)
				treeNode.Nodes.Add(GetNode(childCellInfo, childCellInfo.InfoKind));

			return treeNode;
		}

		// 情報を導く
		private CellInfo GetCellInfo(TreeNode node)
		{
			// Walks the tree depth-first and rewrites each Tag's CellInfoes list from the node's
			// children, in tree order. A node without a Tag returns null, which its parent adds as
			// an entry.
			CellInfo cellInfo = (CellInfo)node.Tag;
			if (cellInfo == null)
				return null;

			cellInfo.CellInfoes.Clear();
			foreach (TreeNode childNode in node.Nodes)
				cellInfo.CellInfoes.Add(GetCellInfo(childNode));

			return cellInfo;
		}

		/// <summary>
		/// Turns an Excel selection into a CellInfo. DropData coordinates are 1-based and stored
		/// 0-based; a start of 0 spreads the range over the whole axis, and ex = ey = -1 marks a
		/// single cell. Line and strip selections are built directly; a block asks RepeatTypeDialog
		/// how to repeat, and null is returned when that dialog is not confirmed.
		/// </summary>
		private CellInfo GetDropDataCellInfo(DropData dropData)
		{
			CellInfo cellInfo;

			// SimpleGridでシート：左上1ヶセルを選択の場合
			if (dropData.ex == -1 && dropData.ey == -1)
			{
				// Example: sx 2 and sy 3 give column 1, row 2, as a single non-range cell.
				cellInfo = new CellInfo();
				cellInfo.ID = dropData.cell;
				cellInfo.CellPosition.StartColumnIndex = dropData.sx - 1;
				cellInfo.CellPosition.StartRowIndex = dropData.sy - 1;
				cellInfo.CellPosition.EndColumnIndex = dropData.sx - 1;
				cellInfo.CellPosition.EndRowIndex = dropData.sy - 1;
				cellInfo.CellValue.DataType = dropData.dataType;
				cellInfo.RepeatInfo.RepeatType = RepeatType.Default;
				cellInfo.InfoKind = InfoKind.Cell;
				cellInfo.SheetName = dropData.sheetName;
				cellInfo.CellValue.DataSource = this.cells.DataSource;
				return cellInfo;
			}

			// SimpleGridの行単位または列単位で選択の場合
			if (dropData.sy == 0 && dropData.sx == dropData.ex ||
				dropData.sx == 0 && dropData.sy == dropData.ey)
			{
				// The last 0-based column and row for the file type, used when a start of 0
				// spreads the range. Example: sy 0 with sx = ex = 3 on XLS gives column 2, rows 0
				// to 65535.
				int maxCol = cells.FileType == ExcelFileType.XLS ? 255 : 16383; 
				int maxRow = cells.FileType == ExcelFileType.XLS ? 65535 : 1048575; 
				cellInfo = new CellInfo();
				cellInfo.ID = dropData.cell;
				cellInfo.CellPosition.StartColumnIndex = dropData.sx == 0 ? 0 : dropData.sx - 1;
				cellInfo.CellPosition.StartRowIndex = dropData.sy == 0 ? 0 : dropData.sy - 1;
				cellInfo.CellPosition.EndColumnIndex = dropData.sx == 0 ? maxCol : dropData.ex - 1;
				cellInfo.CellPosition.EndRowIndex = dropData.sy == 0 ? maxRow : dropData.ey - 1;
				cellInfo.CellValue.DataType = dropData.dataType;
				cellInfo.RepeatInfo.RepeatType = RepeatType.Default;
				cellInfo.InfoKind = InfoKind.Cell;
				cellInfo.SheetName = dropData.sheetName;
				cellInfo.CellValue.DataSource = this.cells.DataSource;
				return cellInfo;
			}

			// SimpleGridで水平・垂直範囲選択の場合
			if (dropData.sx == dropData.ex && dropData.sy != dropData.ey ||
				dropData.sx != dropData.ex && dropData.sy == dropData.ey)
			{
				// A one-row or one-column strip becomes a range whose children are its cells,
				// except those covered by a merge without being its top-left cell. Example: sx 2
				// to 4 on row 5 gives a range over columns 1 to 3, row 4, with three children when
				// nothing is merged.
				cellInfo = new CellInfo();
				cellInfo.ID = dropData.cell;
				cellInfo.CellPosition.StartColumnIndex = dropData.sx - 1;
				cellInfo.CellPosition.StartRowIndex = dropData.sy - 1;
				cellInfo.CellPosition.EndColumnIndex = dropData.ex - 1;
				cellInfo.CellPosition.EndRowIndex = dropData.ey - 1;
				cellInfo.CellPosition.RangeCell = true;
				cellInfo.CellValue.DataType = dropData.dataType;
				cellInfo.RepeatInfo.RepeatType = RepeatType.Default;
				cellInfo.InfoKind = InfoKind.Cell;
				cellInfo.SheetName = dropData.sheetName;
				cellInfo.CellValue.DataSource = this.cells.DataSource;
				for(int y = dropData.sy; y <= dropData.ey; y++)
				{
					for (int x = dropData.sx; x <= dropData.ex; x++)
					{
						if (CheckMergeCell(dropData, x, y))
						{
							// 入力値として子に登録（結合セルの場合、告知している親セル以外の左上のセル位置を登録しない）
							CellInfo childCellInfo = new CellInfo();
							childCellInfo.CellPosition.StartColumnIndex = x - 1;
							childCellInfo.CellPosition.StartRowIndex = y - 1;
							childCellInfo.CellPosition.EndColumnIndex = x - 1;
							childCellInfo.CellPosition.EndRowIndex = y - 1;
							childCellInfo.ID = childCellInfo.CellPosition.ToString();
							childCellInfo.CellValue.DataType = dropData.dataType;
							childCellInfo.RepeatInfo.RepeatType = RepeatType.Default;
							childCellInfo.InfoKind = InfoKind.Cell;
							childCellInfo.SheetName = dropData.sheetName;
							childCellInfo.CellValue.DataSource = this.cells.DataSource;
							cellInfo.CellInfoes.Add(childCellInfo);
						}
					}
				}
				return cellInfo;
			}
			// 水平・垂直範囲選択は、繰返し・個別・1セルから指定するのか問う
			RepeatTypeDialog dialog = new RepeatTypeDialog();
			// Vertical repeat needs a nonzero column start and several rows; horizontal repeat
			// needs a nonzero row start and several columns; each-cell needs both starts nonzero.
			dialog.VerticalRadioButtonEnabled = (dropData.sx != 0) && dropData.sy != dropData.ey;
			dialog.HorizontalRadioButtonEnabled = (dropData.sy != 0) && dropData.sx != dropData.ex;
			dialog.EachRadioButtonEnabled = dropData.sx !=0 && dropData.sy != 0;
			DialogResult result = dialog.ShowDialog();
			if (result != DialogResult.OK)
				return null;

			cellInfo = new CellInfo();
			switch (dialog.RepeatKind)
			{
				case 0:
					// 水平繰返し設定
					cellInfo.ID = dropData.cell;
					cellInfo.CellPosition.StartColumnIndex = dropData.sx - 1;
					cellInfo.CellPosition.StartRowIndex = dropData.sy == 0 ? 0 : dropData.sy - 1;
					cellInfo.CellPosition.EndColumnIndex = dropData.ex - 1;
					cellInfo.CellPosition.EndRowIndex = dropData.ey == 0 ? 0 : dropData.ey - 1;
					cellInfo.CellPosition.RangeCell = true;
					cellInfo.RepeatInfo.RepeatType = RepeatType.Horizontaly;
					// RepeatLength counts the selected rows, or is 0 when sy is 0: sy 4 and ey 6
					// give 3.
					cellInfo.RepeatInfo.RepeatLength = dropData.sy == 0 ? 0 : dropData.ey - dropData.sy + 1; 
					cellInfo.InfoKind = InfoKind.Cell;
					cellInfo.SheetName = dropData.sheetName;
					cellInfo.CellValue.DataSource = this.cells.DataSource;
					// One column keeps the drop's data type. Several columns make a MultiCell with
					// one child per column, all on the first selected row. Example: sx 2, ex 3 and
					// sy 4 give children at columns 1 and 2, row 3.
					if (dropData.sx == dropData.ex)
					{
						cellInfo.CellValue.DataType = dropData.dataType;
					}
					else
					{
						// 複数列の場合は、個別とする　// 横方向は子を作る
						cellInfo.CellValue.DataType = DataType.MultiCell;
						for (int col = dropData.sx; col <= dropData.ex; col++)
						{
							CellInfo childCellInfo = new CellInfo();
							childCellInfo.CellPosition.StartColumnIndex = col - 1;
							childCellInfo.CellPosition.StartRowIndex = dropData.sy == 0 ? 0 : dropData.sy - 1;
							childCellInfo.CellPosition.EndColumnIndex = col - 1;
							childCellInfo.CellPosition.EndRowIndex = dropData.sy == 0 ? 0 : dropData.sy - 1;
							childCellInfo.ID = childCellInfo.CellPosition.ToString();
							childCellInfo.CellValue.DataType = dropData.dataType;
							childCellInfo.RepeatInfo.RepeatType = RepeatType.Default;
							childCellInfo.InfoKind = InfoKind.Cell;
							childCellInfo.SheetName = dropData.sheetName;
							childCellInfo.CellValue.DataSource = this.cells.DataSource;
							cellInfo.CellInfoes.Add(childCellInfo);
						}
					}
					break;
				case 1:
					// 垂直繰返し設定
					cellInfo.ID = dropData.cell;
					cellInfo.CellPosition.StartColumnIndex = dropData.sx == 0 ? 0 : dropData.sx - 1;
					cellInfo.CellPosition.StartRowIndex = dropData.sy - 1;
					cellInfo.CellPosition.EndColumnIndex = dropData.ex == 0 ? 0 : dropData.ex - 1;
					cellInfo.CellPosition.EndRowIndex = dropData.ey - 1;
					cellInfo.CellPosition.RangeCell = true;
					cellInfo.RepeatInfo.RepeatType = RepeatType.Verticaly;
					// RepeatLength counts the selected columns here, or is 0 when sx is 0.
					cellInfo.RepeatInfo.RepeatLength = dropData.sx == 0 ? 0 : dropData.ex - dropData.sx + 1; 
					cellInfo.InfoKind = InfoKind.Cell;
					cellInfo.SheetName = dropData.sheetName;
					cellInfo.CellValue.DataSource = this.cells.DataSource;
					// Several rows make a MultiCell with one child per row, all in the first
					// column.
					if (dropData.sy == dropData.ey)
					{
						cellInfo.CellValue.DataType = dropData.dataType;
					}
					else
					{
						// 複数行の場合は、個別とする　// 縦方向は子を作る
						cellInfo.CellValue.DataType = DataType.MultiCell;
						for (int row = dropData.sy; row <= dropData.ey; row++)
						{
							CellInfo childCellInfo = new CellInfo();
							childCellInfo.CellPosition.StartColumnIndex = dropData.sx == 0 ? 0 : dropData.sx - 1;
							childCellInfo.CellPosition.StartRowIndex = row - 1;
							childCellInfo.CellPosition.EndColumnIndex = dropData.sx == 0 ? 0 : dropData.sx - 1;
							childCellInfo.CellPosition.EndRowIndex = row - 1;
							childCellInfo.ID = childCellInfo.CellPosition.ToString();
							childCellInfo.CellValue.DataType = dropData.dataType;
							childCellInfo.RepeatInfo.RepeatType = RepeatType.Default;
							childCellInfo.InfoKind = InfoKind.Cell;
							childCellInfo.SheetName = dropData.sheetName;
							childCellInfo.CellValue.DataSource = this.cells.DataSource;
							cellInfo.CellInfoes.Add(childCellInfo);
						}
					}
					break;
				case 2:
					// 個別設定
					cellInfo.ID = dropData.cell; // "A1:B2"
					cellInfo.CellPosition.StartColumnIndex = dropData.sx - 1;
					cellInfo.CellPosition.StartRowIndex = dropData.sy - 1;
					cellInfo.CellPosition.EndColumnIndex = dropData.ex - 1;
					cellInfo.CellPosition.EndRowIndex = dropData.ey - 1;
					cellInfo.CellValue.DataType = DataType.MultiCell;
					cellInfo.CellPosition.RangeCell = true;
					cellInfo.RepeatInfo.RepeatType = RepeatType.Default;
					cellInfo.InfoKind = InfoKind.Cell;
					cellInfo.SheetName = dropData.sheetName;
					cellInfo.CellValue.DataSource = this.cells.DataSource;
					// Every cell of the block becomes a child, except cells covered by a merge
					// without being its top-left cell.
					for (int row = dropData.sy; row <= dropData.ey; row++)
					{
						for (int col = dropData.sx; col <= dropData.ex; col++)
						{
							if (CheckMergeCell(dropData, col, row))
							{
								CellInfo childCellInfo = new CellInfo();
								childCellInfo.CellPosition.StartColumnIndex = col - 1;
								childCellInfo.CellPosition.StartRowIndex = row - 1;
								childCellInfo.CellPosition.EndColumnIndex = col - 1;
								childCellInfo.CellPosition.EndRowIndex = row - 1;
								childCellInfo.ID = childCellInfo.CellPosition.ToString();
								childCellInfo.CellValue.DataType = dropData.dataType;
								childCellInfo.RepeatInfo.RepeatType = RepeatType.Default;
								childCellInfo.InfoKind = InfoKind.Cell;
								childCellInfo.SheetName = dropData.sheetName;
								childCellInfo.CellValue.DataSource = this.cells.DataSource;
								cellInfo.CellInfoes.Add(childCellInfo);
							}
						}
					}
					break;
				case 3:
					// 1セルのみ設定
					cellInfo.ID = dropData.cell;
					// Only the block's top-left cell is kept, as a non-range cell.
					cellInfo.CellPosition.StartColumnIndex = dropData.sx - 1;
					cellInfo.CellPosition.StartRowIndex = dropData.sy - 1;
					cellInfo.CellPosition.EndColumnIndex = dropData.sx - 1;
					cellInfo.CellPosition.EndRowIndex = dropData.sy - 1;
					cellInfo.CellValue.DataType = dropData.dataType;
					cellInfo.RepeatInfo.RepeatType = RepeatType.Default;
					cellInfo.InfoKind = InfoKind.Cell;
					cellInfo.SheetName = dropData.sheetName;
					cellInfo.CellValue.DataSource = this.cells.DataSource;
					break;
			}
			// Any other RepeatKind returns the new CellInfo with only its defaults.
			return cellInfo;
		}

		// ドロップするCellInfoを求める
		private CellInfo GetDropDataCellInfo2(DropData dropData)
		{
			// Variant for section reports, keyed on the drop node's InfoKind. A single cell goes
			// only onto kinds 2 and up; whole rows or columns are refused; a block on a kind-1
			// node takes its section kind from SectionTypeDialog or, with two sections present,
			// from 9 minus their kinds, as in AddSectionNode.
			int kind = ((CellInfo)dropTreeNode.Tag).InfoKind;
			CellInfo cellInfo;

			// SimpleGridでシート：左上1ヶセルを選択の場合  
			if (dropData.ex == -1 && dropData.ey == -1)
			{
				if (kind < 2)
					return null;

				cellInfo = new CellInfo();
				cellInfo.ID = dropData.cell;
				cellInfo.CellPosition.StartColumnIndex = dropData.sx - 1;
				cellInfo.CellPosition.StartRowIndex = dropData.sy - 1;
				cellInfo.CellPosition.EndColumnIndex = dropData.sx - 1;
				cellInfo.CellPosition.EndRowIndex = dropData.sy - 1;
				cellInfo.CellValue.DataType = dropData.dataType;
				cellInfo.RepeatInfo.RepeatType = RepeatType.Default;
				cellInfo.InfoKind = InfoKind.Cell;
				cellInfo.SheetName = dropData.sheetName;
				cellInfo.CellValue.DataSource = this.cells.DataSource;
				return cellInfo;
			}

			// SimpleGridの行単位または列単位で選択の場合  行/列操作は無効
			if (dropData.sy == 0 && dropData.sx == dropData.ex ||
				dropData.sx == 0 && dropData.sy == dropData.ey)
			{
				return null;
			}

			// SimpleGridで水平・垂直範囲選択の場合   
			int kindValue = kind;
			if (kind == 1)
			{
				// Sheetの場合は情報を求める
				switch (dropTreeNode.Nodes.Count)
				{
					case 1:
					case 0:
						SectionTypeDialog dialog = new SectionTypeDialog();
						dialog.SetEnable(dropTreeNode.Nodes.Count == 1 ? ((CellInfo)dropTreeNode.Nodes[0].Tag).InfoKind : -1);
						if (dialog.ShowDialog() == DialogResult.Cancel)
							return null;
						kindValue = dialog.SectionType;
						break;
					case 2:
						int firstSectionKind = ((CellInfo)dropTreeNode.Nodes[0].Tag).InfoKind;
						int secondSectionKind = ((CellInfo)dropTreeNode.Nodes[1].Tag).InfoKind;
						kindValue = 9 - (firstSectionKind + secondSectionKind);
						break;
					default:
						return null;
				}
			}

			cellInfo = new CellInfo();
			// Kind 2 keeps the cell reference as its ID; kinds 3 and 4 take the header and footer
			// names used in Clear.
			string idName = dropData.cell;
			switch (kindValue)
			{
				case 2:
					break;
				case 3:
					idName = "レポートヘッダ";
					break;
				case 4:
					idName = "レポートフッタ";
					break;
			}

			cellInfo.ID = idName;
			cellInfo.CellPosition.StartColumnIndex = dropData.sx - 1;
			// Rows follow the same rule that a 0 start spreads over the whole axis. For kind 2,
			// RepeatLength counts the selected rows: sy 4 to ey 6 gives 3.
			cellInfo.CellPosition.StartRowIndex = dropData.sy == 0 ? 0 : dropData.sy - 1;
			cellInfo.CellPosition.EndColumnIndex = dropData.ex - 1;
			cellInfo.CellPosition.EndRowIndex = dropData.ey == 0 ? 0 : dropData.ey - 1;
			cellInfo.CellPosition.RangeCell = true;
			if (kindValue == 2)
			{
				cellInfo.RepeatInfo.RepeatType = RepeatType.Verticaly;
				cellInfo.RepeatInfo.RepeatLength = dropData.sy == 0 ? 0 : dropData.ey - dropData.sy + 1; 
			}
			cellInfo.InfoKind = kindValue;
			cellInfo.SheetName = dropData.sheetName;
			cellInfo.CellValue.DataSource = this.cells.DataSource;

			// Children are added only when the drop node itself has kind 2, one per selected
			// column on the first row; a new section on a sheet gets none.
			if (kind == 2)
			{
				cellInfo.CellValue.DataType = DataType.MultiCell;
				for (int col = dropData.sx; col <= dropData.ex; col++)
				{
					CellInfo childCellInfo = new CellInfo();
					childCellInfo.CellPosition.StartColumnIndex = col - 1;
					childCellInfo.CellPosition.StartRowIndex = dropData.sy == 0 ? 0 : dropData.sy - 1;
					childCellInfo.CellPosition.EndColumnIndex = col - 1;
					childCellInfo.CellPosition.EndRowIndex = dropData.sy == 0 ? 0 : dropData.sy - 1;
					childCellInfo.ID = childCellInfo.CellPosition.ToString();
					childCellInfo.CellValue.DataType = dropData.dataType;
					childCellInfo.RepeatInfo.RepeatType = RepeatType.Default;
					childCellInfo.InfoKind = InfoKind.Cell;
					childCellInfo.SheetName = dropData.sheetName;
					childCellInfo.CellValue.DataSource = this.cells.DataSource;
					cellInfo.CellInfoes.Add(childCellInfo);
				}
			}
			return cellInfo;
		}

		// node1がnode2の子孫かどうかを判定する
		private static bool IsChildNode(TreeNode node1, TreeNode node2)
		{
			// True when node2 is a proper ancestor of node1, found by walking node1's parents up
			// to the root; a node does not count as its own child.
			if (node1.Parent == node2)
				return true;

			if (node1.Parent != null)
				return IsChildNode(node1.Parent, node2);
			return false;
		}

		private void OnEditModified()
		{
			if (EditModified != null)
				EditModified(this, new EventArgs());
		}

		// 結合したセルのドロップ処理
		private bool CheckMergeCell(DropData dropData, int col, int row)
		{
			// Decides whether the cell at 1-based col and row gets its own child: true for the
			// top-left cell of a merged area or for a cell in no listed merge, false for the other
			// cells a merge covers. The first matching merge decides. Example: a merge at 2,3 with
			// counts 2 and 1 covers 2,3 and 3,3; the first is kept and the second skipped.
			foreach (MergeCell cell in dropData.mergeCell)
			{
				// 左上のセル
				if (cell.posX == col && cell.posY == row)
					return true;

				// 左上のセル以外のセル
				if (col >= cell.posX && col < cell.posX + cell.countX &&
					row >= cell.posY && row < cell.posY + cell.countY)
				{
					return false;
				}
			}
			return true;
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Disposing the container also releases the image list, context menu and timer that
			// were created with it.
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CellInfoEditor));
			System.Windows.Forms.TreeNode treeNode1 = new System.Windows.Forms.TreeNode("Book", 0, 0);
			this.openFileDialog = new System.Windows.Forms.OpenFileDialog();
			this.propertyGrid = new System.Windows.Forms.PropertyGrid();
			this.removeButton = new System.Windows.Forms.ToolStripButton();
			this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
			this.moveDownButton = new System.Windows.Forms.ToolStripButton();
			this.moveUpButton = new System.Windows.Forms.ToolStripButton();
			this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
			this.addChildButton = new System.Windows.Forms.ToolStripButton();
			this.toolStrip = new System.Windows.Forms.ToolStrip();
			this.imageList = new System.Windows.Forms.ImageList(this.components);
			this.removeMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
			this.moveDownMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.moveUpMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
			this.addChildMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.contextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.treeView = new System.Windows.Forms.TreeView();
			this.timer = new System.Windows.Forms.Timer(this.components);
			this.splitContainer = new System.Windows.Forms.SplitContainer();
			this.toolStrip.SuspendLayout();
			this.contextMenuStrip.SuspendLayout();
			this.splitContainer.Panel1.SuspendLayout();
			this.splitContainer.Panel2.SuspendLayout();
			this.splitContainer.SuspendLayout();
			this.SuspendLayout();
			// 
			// propertyGrid
			// 
			this.propertyGrid.Dock = System.Windows.Forms.DockStyle.Fill;
			this.propertyGrid.Location = new System.Drawing.Point(0, 0);
			this.propertyGrid.Name = "propertyGrid";
			this.propertyGrid.Size = new System.Drawing.Size(640, 240);
			this.propertyGrid.TabIndex = 0;
			this.propertyGrid.PropertyValueChanged += new System.Windows.Forms.PropertyValueChangedEventHandler(this.propertyGrid_PropertyValueChanged);
			// 
			// removeButton
			// 
			this.removeButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.removeButton.Image = ((System.Drawing.Image)(resources.GetObject("removeButton.Image")));
			this.removeButton.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.removeButton.Name = "removeButton";
			this.removeButton.Size = new System.Drawing.Size(23, 22);
			this.removeButton.Text = "項目を削除";
			this.removeButton.Click += new System.EventHandler(this.removeButton_Click);
			// 
			// toolStripSeparator2
			// 
			this.toolStripSeparator2.Name = "toolStripSeparator2";
			this.toolStripSeparator2.Size = new System.Drawing.Size(6, 25);
			// 
			// moveDownButton
			// 
			this.moveDownButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.moveDownButton.Image = ((System.Drawing.Image)(resources.GetObject("moveDownButton.Image")));
			this.moveDownButton.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.moveDownButton.Name = "moveDownButton";
			this.moveDownButton.Size = new System.Drawing.Size(23, 22);
			this.moveDownButton.Text = "下に移動";
			this.moveDownButton.Click += new System.EventHandler(this.moveDownButton_Click);
			// 
			// moveUpButton
			// 
			this.moveUpButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.moveUpButton.Image = ((System.Drawing.Image)(resources.GetObject("moveUpButton.Image")));
			this.moveUpButton.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.moveUpButton.Name = "moveUpButton";
			this.moveUpButton.Size = new System.Drawing.Size(23, 22);
			this.moveUpButton.Text = "上に移動";
			this.moveUpButton.Click += new System.EventHandler(this.moveUpButton_Click);
			// 
			// toolStripSeparator1
			// 
			this.toolStripSeparator1.Name = "toolStripSeparator1";
			this.toolStripSeparator1.Size = new System.Drawing.Size(6, 25);
			// 
			// addChildButton
			// 
			this.addChildButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.addChildButton.Image = ((System.Drawing.Image)(resources.GetObject("addChildButton.Image")));
			this.addChildButton.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.addChildButton.Name = "addChildButton";
			this.addChildButton.Size = new System.Drawing.Size(23, 22);
			this.addChildButton.Text = "子に追加";
			this.addChildButton.Click += new System.EventHandler(this.addChildButton_Click);
			// 
			// toolStrip
			// 
			this.toolStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.addChildButton,
            this.toolStripSeparator1,
            this.moveUpButton,
            this.moveDownButton,
            this.toolStripSeparator2,
            this.removeButton});
			this.toolStrip.Location = new System.Drawing.Point(0, 0);
			this.toolStrip.Name = "toolStrip";
			this.toolStrip.Size = new System.Drawing.Size(640, 25);
			this.toolStrip.TabIndex = 0;
			this.toolStrip.Text = "toolStrip1";
			// 
			// imageList
			// 
			this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
			this.imageList.TransparentColor = System.Drawing.Color.Transparent;
			this.imageList.Images.SetKeyName(0, "book.png");
			this.imageList.Images.SetKeyName(1, "sheet.png");
			this.imageList.Images.SetKeyName(2, "data.png");
			this.imageList.Images.SetKeyName(3, "tag.png");
			// 
			// removeMenuItem
			// 
			this.removeMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("removeMenuItem.Image")));
			this.removeMenuItem.ImageTransparentColor = System.Drawing.Color.Fuchsia;
			this.removeMenuItem.Name = "removeMenuItem";
			this.removeMenuItem.Size = new System.Drawing.Size(152, 22);
			this.removeMenuItem.Text = "項目を削除";
			this.removeMenuItem.Click += new System.EventHandler(this.removeButton_Click);
			// 
			// toolStripSeparator4
			// 
			this.toolStripSeparator4.Name = "toolStripSeparator4";
			this.toolStripSeparator4.Size = new System.Drawing.Size(149, 6);
			// 
			// moveDownMenuItem
			// 
			this.moveDownMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("moveDownMenuItem.Image")));
			this.moveDownMenuItem.ImageTransparentColor = System.Drawing.Color.Fuchsia;
			this.moveDownMenuItem.Name = "moveDownMenuItem";
			this.moveDownMenuItem.Size = new System.Drawing.Size(152, 22);
			this.moveDownMenuItem.Text = "下に移動";
			this.moveDownMenuItem.Click += new System.EventHandler(this.moveDownButton_Click);
			// 
			// moveUpMenuItem
			// 
			this.moveUpMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("moveUpMenuItem.Image")));
			this.moveUpMenuItem.ImageTransparentColor = System.Drawing.Color.Fuchsia;
			this.moveUpMenuItem.Name = "moveUpMenuItem";
			this.moveUpMenuItem.Size = new System.Drawing.Size(152, 22);
			this.moveUpMenuItem.Text = "上に移動";
			this.moveUpMenuItem.Click += new System.EventHandler(this.moveUpButton_Click);
			// 
			// toolStripSeparator3
			// 
			this.toolStripSeparator3.Name = "toolStripSeparator3";
			this.toolStripSeparator3.Size = new System.Drawing.Size(149, 6);
			// 
			// addChildMenuItem
			// 
			this.addChildMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("addChildMenuItem.Image")));
			this.addChildMenuItem.ImageTransparentColor = System.Drawing.Color.Fuchsia;
			this.addChildMenuItem.Name = "addChildMenuItem";
			this.addChildMenuItem.Size = new System.Drawing.Size(152, 22);
			this.addChildMenuItem.Text = "子に追加";
			this.addChildMenuItem.Click += new System.EventHandler(this.addChildButton_Click);
			// 
			// contextMenuStrip
			// 
			this.contextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.addChildMenuItem,
            this.toolStripSeparator3,
            this.moveUpMenuItem,
            this.moveDownMenuItem,
            this.toolStripSeparator4,
            this.removeMenuItem});
			this.contextMenuStrip.Name = "contextMenuStrip";
			this.contextMenuStrip.Size = new System.Drawing.Size(153, 126);
			// 
			// treeView
			// 
			this.treeView.AllowDrop = true;
			this.treeView.ContextMenuStrip = this.contextMenuStrip;
			this.treeView.Dock = System.Windows.Forms.DockStyle.Fill;
			this.treeView.HideSelection = false;
			this.treeView.ImageIndex = 0;
			this.treeView.ImageList = this.imageList;
			this.treeView.LabelEdit = true;
			this.treeView.Location = new System.Drawing.Point(0, 25);
			this.treeView.Name = "treeView";
			treeNode1.ImageIndex = 0;
			treeNode1.Name = "bookNode";
			treeNode1.SelectedImageIndex = 0;
			treeNode1.Text = "Book";
			this.treeView.Nodes.AddRange(new System.Windows.Forms.TreeNode[] {
            treeNode1});
			this.treeView.SelectedImageIndex = 0;
			this.treeView.Size = new System.Drawing.Size(640, 211);
			this.treeView.TabIndex = 1;
			this.treeView.AfterLabelEdit += new System.Windows.Forms.NodeLabelEditEventHandler(this.treeView_AfterLabelEdit);
			this.treeView.ItemDrag += new System.Windows.Forms.ItemDragEventHandler(this.treeView_ItemDrag);
			this.treeView.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeView_AfterSelect);
			this.treeView.DragDrop += new System.Windows.Forms.DragEventHandler(this.treeView_DragDrop);
			this.treeView.DragEnter += new System.Windows.Forms.DragEventHandler(this.treeView_DragEnter);
			this.treeView.DragOver += new System.Windows.Forms.DragEventHandler(this.treeView_DragOver);
			this.treeView.DragLeave += new System.EventHandler(this.treeView_DragLeave);
			this.treeView.DoubleClick += new System.EventHandler(this.treeView_DoubleClick);
			this.treeView.KeyUp += new System.Windows.Forms.KeyEventHandler(this.treeView_KeyUp);
			this.treeView.MouseDown += new System.Windows.Forms.MouseEventHandler(this.treeView_MouseDown);
			// 
			// timer
			// 
			this.timer.Interval = 10;
			this.timer.Tick += new System.EventHandler(this.timer_Tick);
			// 
			// splitContainer
			// 
			this.splitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
			this.splitContainer.Location = new System.Drawing.Point(0, 0);
			this.splitContainer.Name = "splitContainer";
			this.splitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal;
			// 
			// splitContainer.Panel1
			// 
			this.splitContainer.Panel1.Controls.Add(this.treeView);
			this.splitContainer.Panel1.Controls.Add(this.toolStrip);
			// 
			// splitContainer.Panel2
			// 
			this.splitContainer.Panel2.Controls.Add(this.propertyGrid);
			this.splitContainer.Size = new System.Drawing.Size(640, 480);
			this.splitContainer.SplitterDistance = 236;
			this.splitContainer.TabIndex = 1;
			// 
			// CellInfoEditor
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.splitContainer);
			this.Name = "CellInfoEditor";
			this.Size = new System.Drawing.Size(640, 480);
			this.toolStrip.ResumeLayout(false);
			this.toolStrip.PerformLayout();
			this.contextMenuStrip.ResumeLayout(false);
			this.splitContainer.Panel1.ResumeLayout(false);
			this.splitContainer.Panel1.PerformLayout();
			this.splitContainer.Panel2.ResumeLayout(false);
			this.splitContainer.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
  }
}
