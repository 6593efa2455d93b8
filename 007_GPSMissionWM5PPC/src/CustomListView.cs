using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using SeldeTor;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// One row of a CustomListView: a mission's id, name and distance, and whether it is subscribed.
	/// </summary>
	public struct CustomListViewItem
	{
		public long id;
		public string Name;
		public bool Subscribed;
		public string Distance;

		public CustomListViewItem(long id, string name, bool subscribed, string distance)
		{
			this.id = id;
			this.Name = name;
			this.Subscribed = subscribed;
			this.Distance = distance;
		}
	}

	/// <summary>
	/// The rows of a CustomListView; the inner Items list holds them in order.
	/// </summary>
	public class CustomListViewItemCollection
	{
		public readonly ArrayList Items = new ArrayList();
		private CustomListView owner;

		public CustomListViewItemCollection(CustomListView owner)
		{
			this.owner = owner;
		}

		public CustomListViewItem this[int index]
		{
			get { return (CustomListViewItem)Items[index]; }
			set
			{
				Items[index] = value;
				owner.Invalidate();
			}
		}

		public void Add(CustomListViewItem item)
		{
			Items.Add(item);
			owner.Invalidate();
		}

		public void Clear()
		{
			Items.Clear();
			owner.SelectedIndex = 0;
		}
	}

	/// <summary>
	/// A list of missions, one row each with name and distance, subscribed rows highlighted; Up
	/// and Down or a tap select a row.
	/// </summary>
	public class CustomListView : Control
	{
		private int selectedIndex = 0;
		private int firstRow = 0;
		public readonly CustomListViewItemCollection Items;

		public CustomListView(Resolution res)
		{
			Items = new CustomListViewItemCollection(this);
			this.SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint, true);
		}

		public int SelectedIndex
		{
			get { return selectedIndex; }
			set
			{
				selectedIndex = value;
				Invalidate();
			}
		}

		private int RowHeight
		{
			get { return Font.Height + 6; }
		}

		public void ProcessKeyEvent(KeyEventArgs e)
		{
			if (e.KeyCode == Keys.Down && selectedIndex < Items.Items.Count - 1)
			{
				SelectedIndex = selectedIndex + 1;
			}
			else if (e.KeyCode == Keys.Up && selectedIndex > 0)
			{
				SelectedIndex = selectedIndex - 1;
			}
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			int row = firstRow + e.Y / RowHeight;
			if (row < Items.Items.Count)
			{
				SelectedIndex = row;
			}
			base.OnMouseDown(e);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			Graphics g = e.Graphics;
			g.Clear(BackColor);
			int visibleRows = Math.Max(1, Height / RowHeight);
			// The selected row is kept in view.
			firstRow = Math.Min(firstRow, selectedIndex);
			firstRow = Math.Max(firstRow, selectedIndex - visibleRows + 1);
			using (Brush text = new SolidBrush(ForeColor))
			using (Brush selection = new SolidBrush(Color.FromArgb(69, 69, 69)))
			{
				for (int i = firstRow; i < Items.Items.Count && i < firstRow + visibleRows; i++)
				{
					CustomListViewItem item = Items[i];
					Rectangle row = new Rectangle(0, (i - firstRow) * RowHeight, Width, RowHeight);
					if (i == selectedIndex)
					{
						g.FillRectangle(selection, row);
					}
					Font font = item.Subscribed ? GlobalDrawingObjects.defaultFontBold : Font;
					SizeF distance = g.MeasureString(item.Distance, Font);
					g.DrawString(item.Name, font, text, new RectangleF(row.X + 2, row.Y + 3, row.Width - distance.Width - 4, RowHeight));
					g.DrawString(item.Distance, Font, text, row.Right - distance.Width - 2, row.Y + 3);
				}
			}
		}
	}
}
