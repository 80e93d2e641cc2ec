using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace Scroller
{
	/// <summary>
	/// A short example of the Scroller library: a KList of labels and pictures, drawn by the list
	/// and scrolled by dragging with the mouse, the way myPlayerPPC uses it.
	/// </summary>
	public class ScrollerExample : Form
	{
		KList klist;
		Bitmap bufferBitmap;
		Graphics bufferGraphics;
		Timer timer1 = new Timer();
		int timerCount = 0;

		public ScrollerExample()
		{
			Text = "Scroller example";
			ClientSize = new Size(240, 320);
			bufferBitmap = new Bitmap(240, 320);
			bufferGraphics = Graphics.FromImage(bufferBitmap);
			klist = new KList(0, 0, 240, 320, 1, 1);

			// One item holds every control; the list draws them at their own locations.
			ArrayList items = new ArrayList();
			Label title = new Label();
			title.Text = "Drag the list up and down";
			title.Font = new Font("Tahoma", 10, FontStyle.Bold);
			title.ForeColor = Color.White;
			title.Location = new Point(6, 8);
			title.Size = new Size(228, 20);
			items.Add(title);
			int y = 40;
			for (int i = 1; i <= 20; i++, y += 56)
			{
				PictureBox pbox = new PictureBox();
				pbox.Image = picture(Color.FromArgb((i * 70) % 256, (i * 40) % 256, 255 - (i * 12) % 256), i);
				pbox.Location = new Point(6, y);
				pbox.Size = new Size(48, 48);
				items.Add(pbox);
				Label lab = new Label();
				lab.Text = "Item " + i;
				lab.Font = new Font("Tahoma", 10, FontStyle.Regular);
				lab.ForeColor = Color.White;
				lab.Location = new Point(64, y + 14);
				lab.Size = new Size(170, 20);
				items.Add(lab);
			}
			klist.addItem(new KItem(y, items));
			klist.totalHeight = Math.Max(y, 320);
			klist.PreRender();

			Paint += delegate(object s, PaintEventArgs e)
			{
				klist.Render(bufferGraphics);
				e.Graphics.DrawImage(bufferBitmap, 0, 0);
			};
			MouseDown += delegate(object s, MouseEventArgs e) { if (klist.MouseDown(e)) Refresh(); };
			MouseMove += delegate(object s, MouseEventArgs e) { klist.MouseMove(e); Refresh(); };
			MouseUp += delegate(object s, MouseEventArgs e) { klist.MouseUp(e); };

			// After a drag the list coasts on; its speed drops by one every 10th tick.
			timer1.Interval = 10;
			timer1.Tick += delegate
			{
				bool needsRefresh = klist.ScreenUpdateTick();
				if (++timerCount % 10 == 0)
				{
					timerCount = 0;
					klist.VelocUpdateTick();
				}
				if (needsRefresh) Refresh();
			};
			timer1.Enabled = true;
		}

		// The background is left alone so Paint draws the whole buffer without flicker.
		protected override void OnPaintBackground(PaintEventArgs e) { }

		static Bitmap picture(Color color, int number)
		{
			Bitmap bmp = new Bitmap(48, 48);
			using (Graphics g = Graphics.FromImage(bmp))
			{
				g.FillEllipse(new SolidBrush(color), 0, 0, 47, 47);
				g.DrawString(number.ToString(), new Font("Tahoma", 12, FontStyle.Bold), Brushes.White, 12, 14);
			}
			return bmp;
		}

		[STAThread]
		static void Main()
		{
			Application.Run(new ScrollerExample());
		}
	}
}
