// Stand-in for the XPTable library: the column, row and cell model the LorraNor controls call, written
// from those calls alone. It is not the original library.
using System;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace XPTable.Editors
{
	/// <summary>Editing is not offered: the controls only import this namespace.</summary>
	internal interface ICellEditor { }
}

namespace XPTable.Models
{
	public enum ImageSizeMode { Normal }

	public enum RowAlignment { Top, Center, Bottom }

	/// <summary>A column: header text, tooltip and width; it paints its cells.</summary>
	public abstract class Column
	{
		private string text;
		private int width = 75;
		private bool visible = true;
		internal ColumnModel Model;

		public string Text { get { return text; } set { text = value; Changed(); } }
		public string ToolTipText { get; set; }
		public bool Editable { get; set; }
		public int Width { get { return width; } set { width = value; Changed(); } }
		public bool Visible { get { return visible; } set { visible = value; Changed(); } }

		private void Changed()
		{
			if (Model != null && Model.Table != null) Model.Table.Invalidate();
		}

		internal virtual string CellText(Cell cell) { return cell.Text; }

		internal virtual void PaintCell(Graphics g, Cell cell, Rectangle r, Font font, Color color, RowAlignment align)
		{
			if (cell.Image != null)
			{
				g.DrawImage(cell.Image, r.X + 2, ImageTop(cell.Image, r, align), cell.Image.Width, cell.Image.Height);
				r = new Rectangle(r.X + cell.Image.Width + 4, r.Y, Math.Max(0, r.Width - cell.Image.Width - 4), r.Height);
			}
			TextFormatFlags v = align == RowAlignment.Top ? TextFormatFlags.Top : align == RowAlignment.Bottom ? TextFormatFlags.Bottom : TextFormatFlags.VerticalCenter;
			TextRenderer.DrawText(g, CellText(cell), font, r, color, v | Horizontal | TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine);
		}

		internal virtual TextFormatFlags Horizontal { get { return TextFormatFlags.Left; } }

		internal static int ImageTop(Image img, Rectangle r, RowAlignment align)
		{
			return align == RowAlignment.Top ? r.Y : align == RowAlignment.Bottom ? r.Bottom - img.Height : r.Y + (r.Height - img.Height) / 2;
		}
	}

	public class TextColumn : Column { }

	/// <summary>Shows the cell's Data (its Text when there is no Data), right-aligned.</summary>
	public class NumberColumn : Column
	{
		internal override string CellText(Cell cell) { return cell.Data != null ? Convert.ToString(cell.Data) : cell.Text; }
		internal override TextFormatFlags Horizontal { get { return TextFormatFlags.Right; } }
	}

	/// <summary>Shows only the cell's image, centred.</summary>
	public class ImageColumn : Column
	{
		internal override void PaintCell(Graphics g, Cell cell, Rectangle r, Font font, Color color, RowAlignment align)
		{
			if (cell.Image != null)
				g.DrawImage(cell.Image, r.X + (r.Width - cell.Image.Width) / 2, ImageTop(cell.Image, r, align), cell.Image.Width, cell.Image.Height);
		}
	}

	public class ColumnModel
	{
		internal Table Table;
		public ColumnModel() { Columns = new ColumnCollection(this); }
		public ColumnCollection Columns { get; private set; }
	}

	public class ColumnCollection : Collection<Column>
	{
		private readonly ColumnModel owner;
		internal ColumnCollection(ColumnModel owner) { this.owner = owner; }

		public void AddRange(Column[] columns)
		{
			foreach (Column c in columns) Add(c);
		}

		protected override void InsertItem(int index, Column item)
		{
			item.Model = owner;
			base.InsertItem(index, item);
			if (owner.Table != null) owner.Table.Invalidate();
		}
	}

	public class TableModel
	{
		private int rowHeight = 15;
		internal Table Table;

		public TableModel()
		{
			Rows = new RowCollection(this);
			Selections = new Selection(this);
		}

		public RowCollection Rows { get; private set; }
		public Selection Selections { get; private set; }
		public int RowHeight { get { return rowHeight; } set { rowHeight = value; Changed(); } }

		internal void Changed()
		{
			if (Table != null) Table.ModelChanged();
		}
	}

	/// <summary>The selected rows, in table order.</summary>
	public class Selection
	{
		private readonly TableModel model;
		private readonly List<Row> rows = new List<Row>();
		internal Selection(TableModel model) { this.model = model; }

		public Row[] SelectedItems
		{
			get { return model.Rows.Where(r => rows.Contains(r)).ToArray(); }
		}

		internal bool Contains(Row row) { return rows.Contains(row); }

		/// <summary>Selects only the given row (none with null); true when the selection changed.</summary>
		internal bool Select(Row row)
		{
			if (row == null ? rows.Count == 0 : rows.Count == 1 && rows[0] == row) return false;
			rows.Clear();
			if (row != null) rows.Add(row);
			return true;
		}

		internal bool Remove(Row row) { return rows.Remove(row); }
	}

	public class RowCollection : Collection<Row>
	{
		private readonly TableModel owner;
		internal RowCollection(TableModel owner) { this.owner = owner; }

		protected override void InsertItem(int index, Row item)
		{
			item.Model = owner;
			base.InsertItem(index, item);
			owner.Changed();
		}

		protected override void SetItem(int index, Row item)
		{
			Unlink(this[index]);
			item.Model = owner;
			base.SetItem(index, item);
			owner.Changed();
		}

		protected override void RemoveItem(int index)
		{
			Unlink(this[index]);
			base.RemoveItem(index);
			owner.Changed();
		}

		protected override void ClearItems()
		{
			foreach (Row r in this) Unlink(r);
			base.ClearItems();
			owner.Changed();
		}

		private void Unlink(Row row)
		{
			row.Model = null;
			if (owner.Selections.Remove(row) && owner.Table != null) owner.Table.Invalidate();
		}

		/// <summary>Stable reorder of the rows.</summary>
		internal void Reorder(IComparer<Row> comparer)
		{
			List<Row> sorted = this.OrderBy(r => r, comparer).ToList();
			Items.Clear();
			foreach (Row r in sorted) Items.Add(r);
			owner.Changed();
		}
	}

	public class Row
	{
		private RowAlignment alignment = RowAlignment.Center;
		internal TableModel Model;

		public Row() { Cells = new CellCollection(this); }

		public CellCollection Cells { get; private set; }
		public object Tag { get; set; }
		public RowAlignment Alignment { get { return alignment; } set { alignment = value; Changed(); } }

		internal void Changed()
		{
			if (Model != null) Model.Changed();
		}
	}

	public class CellCollection : Collection<Cell>
	{
		private readonly Row owner;
		internal CellCollection(Row owner) { this.owner = owner; }

		protected override void InsertItem(int index, Cell item)
		{
			item.Row = owner;
			base.InsertItem(index, item);
			owner.Changed();
		}
	}

	public class Cell
	{
		private string text;
		private object data;
		private Image image;
		internal Row Row;

		public Cell() { }
		public Cell(string text) { this.text = text; }
		public Cell(object data) { this.data = data; }

		public string Text { get { return text; } set { text = value; Changed(); } }
		public object Data { get { return data; } set { data = value; Changed(); } }
		public Image Image { get { return image; } set { image = value; Changed(); } }
		public ImageSizeMode ImageSizeMode { get; set; }
		public string ToolTipText { get; set; }
		public object Tag { get; set; }

		private void Changed()
		{
			if (Row != null) Row.Changed();
		}
	}
}
