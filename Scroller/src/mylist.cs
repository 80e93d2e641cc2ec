/*
 * KList paints a set of Windows Forms controls once into an off-screen bitmap and shows a scrolled
 * window of that bitmap, instead of hosting the live controls. Each KItem in kitems supplies
 * controls; PreRender draws their text and images at their own Location into backBitmap, which is
 * sized width by totalHeight, so the caller must set totalHeight before calling it. The update
 * methods then repaint single controls or highlight frames in place, and do nothing until a bitmap
 * exists. Mouse handlers and the two tick methods move slidingY, and Render copies the band
 * starting at slidingY to the screen.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace Scroller
{
	public class KList
	{
		#region Members
		/// <summary>
		/// Holds KItem objects; PreRender casts every entry to KItem, so any other type ends
		/// rendering with an error message.
		/// </summary>
		public ArrayList kitems;

		/// <summary>
		/// Whole content image, width by totalHeight; stays null if clearScreen fails.
		/// </summary>
		Bitmap backBitmap = null;

		/// <summary>
		/// Screen position where Render places the visible window; the source band always starts at
		/// bitmap x 0.
		/// </summary>
		int locationX = 0;
		int locationY = 0;
		
		/// <summary>
		/// The previous highlights are kept so the next update can paint their frames over in black
		/// before drawing the new one.
		/// </summary>
		public Control prevhighlight = null;
		public Control highlight = null;
		public Control previnfohighlight = null;
		public Control infohighlight = null;
		public Color highlightColor = Color.FromArgb(0xED,0x1C,0x91);
		/// <summary>
		/// Height of the full content; sets the bitmap height and the scroll limit totalHeight -
		/// height.
		/// </summary>
		public int totalHeight = 0;
		public int width = 0;
		public int height = 0;

		/// <summary>
		/// Multipliers for the fixed pixel sizes in the button text offset and the highlight size
		/// test.
		/// </summary>
		int scaleX = 1;
		int scaleY = 1;
		#endregion

		/// <summary>
		/// Last pointer position; MouseMove measures each move from here and then resets it, so
		/// every event counts only the distance since the previous one.
		/// </summary>
		public int clickX = 0;
		public int clickY = 0;
		/// <summary>
		/// Top row of the bitmap shown by Render, clamped to 0..totalHeight - height.
		/// </summary>
		public int slidingY = 0;
        /// <summary>
        /// Pixels moved per coasting tick; positive scrolls toward the bottom of the content.
        /// </summary>
        public int veloc = 0;
		public bool drag = false;

		#region "Constructor"
		/// <summary>
		/// Starts with an empty list and no bitmap; totalHeight stays 0 until the caller sets it.
		/// </summary>
		public KList(int x, int y, int width, int height, int scaleX, int scaleY)
		{
			kitems = new ArrayList();
			this.width = width;
			this.height = height;

			locationX = x;
			locationY = y;

			this.scaleX = scaleX;
			this.scaleY = scaleY;
		}

		// Clear the list
		public void clearItems()
		{
			// Only the list is replaced; the old drawing stays in backBitmap until PreRender runs
			// again.
			kitems = new ArrayList();
		}

		public void addItem(KItem item)
		{
			kitems.Add(item);
		}

		/// <summary>
		/// Changes only the visible window; the bitmap is not rebuilt, and Render uses the new size
		/// on its next call.
		/// </summary>
		public void reDim(int width, int height)
		{
			this.width = width;
			this.height = height;
		}
		#endregion

		/// <summary>
		/// Create the fading look in the top
		/// </summary>
		/// <param name="g">Graphics to draw on</param>
		private void fadingHeader(Graphics g)
		{
			Color startcolor = Color.FromArgb(60,60,60);
			Color endcolor = Color.FromArgb(4,4,4);
			try
			{
				// Each slope is -0.6, so y / slope darkens a channel by about 1.67 per row.
				double slopeR = -9.6/(16);
				double slopeG = -9.6/(16);
				double slopeB = -9.6/(16);
				for (int x = 0; x < width; x++)
				{
					for (int y = 0; y < 32; y++)
					{
						// Worked example: y = 10 gives round(10 / -0.6) = -17, so the channel is
						// 60 - 17 = 43; row 31 gives 60 - 52 = 8. The clamps keep results within
						// 0..255.
						int newR = (int)Math.Max( Math.Min( startcolor.R+Math.Round(y / slopeR), 255), 0);
						int newG = (int)Math.Max( Math.Min( startcolor.G+Math.Round(y / slopeG), 255), 0);
						int newB = (int)Math.Max( Math.Min( startcolor.B+Math.Round(y / slopeB), 255), 0);
                        g.FillRectangle(new SolidBrush(Color.FromArgb(newR,newG,newB)), x, y, 1, 1);
					}
				}
			}
			catch { }
		}

		public void clearScreen()
		{
            try
            {
                if (backBitmap != null)
                {
                    backBitmap.Dispose();
                    // Cleared first, so a failed allocation below leaves backBitmap null rather
                    // than the old image.
                    backBitmap = null;
                }

                backBitmap = new Bitmap(this.width, this.totalHeight);

                Graphics g = Graphics.FromImage(backBitmap);
                // The black background is what updateLabel and the black highlight frames paint
                // back to when erasing.
                g.FillRectangle(new SolidBrush(Color.Black), 0, 0, this.width, this.totalHeight);

                // Drawn after the fill so the gradient covers the top 32 rows.
                fadingHeader(g);
            }
            catch { }
		}

		/// <summary>
		/// This function is for pre rendering each element into a bitmap;
		/// this is to be fast, we need only to render the shown part of the bitmap
		/// </summary>
		public void PreRender()
		{
			try
			{
				this.clearScreen();
				Graphics g = Graphics.FromImage(this.backBitmap);
                int counting = 0;
                int drawingcounting = 0;
				// Locations are used as coordinates in the whole content bitmap, so items are not
				// offset by their itemheight here.
				foreach (KItem item in kitems)
				{
					for (int i = 0; i < item.elements.Count; i++)
                    {
						// Types are compared exactly, so a LinkLabel, which derives from Label,
						// falls through to its own branch; controls of any other type are skipped.
						if ((item.elements[i].GetType() == typeof(Label)))
						{
							// Draw a label
							Label lab = ((Label)item.elements[i]);
							g.DrawString(lab.Text, lab.Font, new SolidBrush(lab.ForeColor), new RectangleF( lab.Location.X, lab.Location.Y, lab.Width, lab.Height ));
						}else if ((item.elements[i].GetType() == typeof(LinkLabel)))
						{
							// Draw a link label
							LinkLabel lab = ((LinkLabel)item.elements[i]);
                            int moreindent = 0;
                            // These two link captions are shifted 20 px right; updateHighlight
                            // applies the same shift so its frame lines up.
                            if ((lab.Text == "More ...") || (lab.Text == "< Back"))
                            {
                                moreindent = 20;
                            }
							g.DrawString(lab.Text, lab.Font, new SolidBrush(lab.ForeColor), new RectangleF(lab.Location.X + moreindent, lab.Location.Y, lab.Width, lab.Height));

						}else if ((item.elements[i].GetType() == typeof(Button)))
						{
							// Draw a button
							Button but = (Button)item.elements[i];
							// Text is nudged 2*scaleX right and raised by Font.Size + 9 from the
							// middle: Y = 100, Height = 40, Size = 10 gives 100 + 20 - 10 - 9 =
							// 101.
							g.DrawString(but.Text, but.Font, new SolidBrush(but.ForeColor), new RectangleF( but.Location.X+2*scaleX, but.Location.Y+but.Height/2-but.Font.Size-9, but.Width, but.Height));
						}else if ((item.elements[i].GetType() == typeof(TextBox)))
						{
							TextBox text = (TextBox)item.elements[i];

                            int indentX = 0;
                            int indentY = 0;
                            // The search box alone gets a white backing and a 3 px inset, matching
                            // updateTextBox.
                            if (text.Name == "text_search")
                            {
                                g.FillRectangle(new SolidBrush(Color.White), new Rectangle(text.Location.X, text.Location.Y, text.Width, text.Height));
                                indentX = 3;
                                indentY = 3;

                            }
							g.DrawString(text.Text, text.Font, new SolidBrush(text.ForeColor), new RectangleF( text.Location.X + indentX, text.Location.Y + indentY, text.Width, text.Height ));
						}
						else if ((item.elements[i].GetType() == typeof(PictureBox)))
						{
							PictureBox pbox = (PictureBox)item.elements[i];
                            counting++;
                            if (pbox.Image != null)
                            {
                                // The image is scaled into the box's bounds; the source rectangle
                                // stops one pixel short of the image's width and height.
                                g.DrawImage(pbox.Image, new Rectangle(pbox.Location.X, pbox.Location.Y, pbox.Width, pbox.Height),
                                    new Rectangle(0, 0, pbox.Image.Width - 1, pbox.Image.Height - 1), GraphicsUnit.Pixel);
                                drawingcounting++;
                            }
						}
					}
				}
			}
			catch(Exception ex)
			{
                // Any exception stops drawing the remaining items and shows the exception text.
                MessageBox.Show(ex.ToString());
			}
		}
		/// <summary>
		/// Draws the picture over its slot without clearing it first, so transparent parts keep
		/// what was under them.
		/// </summary>
		public void updateImage(PictureBox pbox)
		{
            try
            {
                if (this.backBitmap != null)
                {
                    Graphics g = Graphics.FromImage(this.backBitmap);
                    g.DrawImage(pbox.Image, new Rectangle(pbox.Location.X, pbox.Location.Y, pbox.Width, pbox.Height),
                        new Rectangle(0, 0, pbox.Image.Width-1, pbox.Image.Height-1), GraphicsUnit.Pixel);
                }
            }
            catch(Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
		}

		public void updateTextBox(TextBox mytext)
		{
            try
            {
                if (this.backBitmap != null)
                {
                    Graphics g = Graphics.FromImage(this.backBitmap);
                    // The old text is painted out before the new text is drawn, because DrawString
                    // does not clear what was there: in black, or in white with the text inset 3
                    // pixels for text_search, as PreRender draws it.
                    int indent = (mytext.Name == "text_search") ? 3 : 0;
                    g.FillRectangle(new SolidBrush(indent != 0 ? Color.White : Color.Black), new Rectangle(mytext.Location.X, mytext.Location.Y, mytext.Width, mytext.Height));
                    g.DrawString(mytext.Text, mytext.Font, new SolidBrush(mytext.ForeColor), new RectangleF(mytext.Location.X + indent, mytext.Location.Y + indent, mytext.Width, mytext.Height));
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
        }


        /// <summary>
        /// Paints the label's area black, then redraws its text, so a changed caption leaves no
        /// traces of the old one.
        /// </summary>
        public void updateLabel(Label mylabel)
        {
            try
            {
                if (this.backBitmap != null)
                {
                    Graphics g = Graphics.FromImage(this.backBitmap);
                    g.FillRectangle(new SolidBrush(Color.Black), new Rectangle(mylabel.Location.X, mylabel.Location.Y, mylabel.Width, mylabel.Height));
                    g.DrawString(mylabel.Text, mylabel.Font, new SolidBrush(mylabel.ForeColor), new RectangleF(mylabel.Location.X, mylabel.Location.Y, mylabel.Width, mylabel.Height));
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
        }

		/// <summary>
		/// Draw the static hightlight in the KList bitmap.
		/// </summary>
		public void updateHighlight()
		{
            try
            {
                if ((highlight != null) && (backBitmap != null))
                {
                    Graphics g = Graphics.FromImage(backBitmap);
                    // The old frame is erased by drawing the same rectangle in black with the same
                    // pen width.
                    if (prevhighlight != null)
                    {
                        int moreindent = 0;
                        if ((prevhighlight.Text == "More ...") || (prevhighlight.Text == "< Back"))
                        {
                            moreindent = 20;
                        }
                        g.DrawRectangle(new Pen(Color.Black, 2), new Rectangle(prevhighlight.Location.X-2+moreindent, prevhighlight.Location.Y-2, prevhighlight.Width+3, prevhighlight.Height+3));
                    }

                    // A control of exactly 66x37 (scaled) is moved and resized on the control
                    // itself: at scale 1, (50,20) becomes (40,14) with size 86x48. After that it
                    // no longer matches, so this happens once per control.
                    if ((highlight.Width == 66 * scaleX) && (highlight.Height == 37 * scaleY))
                    {
                        highlight.Location = new Point(highlight.Location.X-10*scaleX, highlight.Location.Y-6*scaleY);
                        highlight.Size = new Size(86*scaleX,48*scaleY);
                    }

                    int moreindent2 = 0;
                    int sizingwidth = 0;
                    int sizingheight = 0;

                    if ((highlight.Text == "More ...") || (highlight.Text == "< Back"))
                    {
                        moreindent2 = 20;
                    }

                    if (highlight.Name == "SearchButton")
                    {
                        sizingwidth = 2;
                        sizingheight = 2;
                    }

                    // The frame sits 2 px outside the control and 3 px larger; SearchButton's
                    // frame is 2 px larger still.
                    g.DrawRectangle(new Pen(highlightColor, 2), new Rectangle(highlight.Location.X - 2 + moreindent2, highlight.Location.Y - 2, highlight.Width + 3 + sizingwidth, highlight.Height + 3 + sizingheight));
                    prevhighlight = highlight;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
		}

        public void updateInfoHighlight()
        {
            try
            {
                if ((infohighlight != null) && (backBitmap != null))
                {
                    Graphics g = Graphics.FromImage(backBitmap);

                    // Same erase-then-draw order as updateHighlight, with a 1 px pen.
                    if (previnfohighlight != null)
                    {
                        g.DrawRectangle(new Pen(Color.Black, 1), new Rectangle(previnfohighlight.Location.X-1, previnfohighlight.Location.Y-1, previnfohighlight.Width+3, previnfohighlight.Height+2));
                    }

                    g.DrawRectangle(new Pen(highlightColor, 1), new Rectangle(infohighlight.Location.X - 1, infohighlight.Location.Y - 1, infohighlight.Width + 3, infohighlight.Height + 2));
                    previnfohighlight = infohighlight;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
        }

        #region "Mouse action events"
        public void MouseUp(MouseEventArgs e)
		{
			// veloc is kept, so the list goes on coasting after release.
			drag = false;
		}
		/// <summary>
		/// Records the drag anchor and stops any coasting; it always returns true.
		/// </summary>
		public bool MouseDown(MouseEventArgs e)
		{
			clickX = e.X;
			clickY = e.Y;
            veloc = 0;
			return true;
		}
		public void MouseMove(MouseEventArgs e)
		{
			if (e.Button == MouseButtons.Left)
			{
				// Half the upward move, by integer division, doubled: clickY 200 to e.Y 185 gives
				// 15 / 2 = 7, and slidingY grows by 14. Dragging up shows lower content.
				veloc = (clickY - e.Y) / 2;
				this.slidingY += (veloc*2);
				if (slidingY < 0) {slidingY = 0;}
				if (slidingY > (totalHeight - height)){slidingY = (totalHeight - height);}
				clickX = e.X;
				clickY = e.Y;
				// The cap to ±15 is applied after this move's scroll, so only coasting is limited,
				// not the drag itself.
				veloc = CapVeloc(veloc);
				this.drag = true;
            }                                                                             
            
		}
		#endregion

        /// <summary>
        /// Clamps a speed to -15..15.
        /// </summary>
        private int CapVeloc(int v)
        {
            if (v < -15)
            {
                return -15;
            }
            if (v > 15)
            {
                return 15;
            }
            return v;
        }

		public bool ScreenUpdateTick()
		{
				// Called on each timer tick while coasting. It returns true while veloc is not
				// zero, or when it has moved the view back within the content, so the caller
				// knows to repaint.
				int startY = slidingY;
				this.slidingY += veloc;
				if (slidingY < 0) 
				{
					slidingY = 0;
					// At the top edge a fast upward speed is cut to -1, not zero; the clamp then
					// holds the view still until VelocUpdateTick brings it to 0.
					if (veloc < -1)
					{
						veloc = -1;
					}
				}
				if (slidingY > (totalHeight - height)) 
				{
					slidingY =(totalHeight - height);
					if (veloc > 1) 
					{
						veloc = 1;
					}
				}
				if ((veloc != 0) || (slidingY != startY)){return true;}else{return false;}
		}

        /// <summary>
        /// Moves veloc one step toward zero per call, so a speed of 15 stops after 15 calls; it
        /// always returns false.
        /// </summary>
        public bool VelocUpdateTick() {
            if (veloc < 0)
            {
                veloc++;
            }
            if (veloc > 0)
            {
                veloc--;
            }
            return false;
        }

		/// <summary>
		/// Render the visible part of backbitmap
		/// </summary>
		/// <param name="g">Graphics to draw on, the screen object</param>
		public void Render(Graphics g)
		{
            if (backBitmap != null)
            {
                // The clip confines drawing to the list window and stays set on g after the call.
                g.Clip = new Region(new Rectangle(locationX, locationY, width, height));
                // Copies rows slidingY..slidingY + height of the bitmap into the window at
                // locationX, locationY, one to one.
                g.DrawImage(backBitmap, new Rectangle(locationX, locationY, width, height), new Rectangle(0, slidingY, width, height), GraphicsUnit.Pixel);
            }
		}
	}

	/// <summary>
	/// Pairs a row height with the controls of one entry; PreRender reads only elements.
	/// </summary>
	public class KItem
	{
		#region Members
		public int itemheight;
		public ArrayList elements;
		#endregion

		#region "Constructor add members"
		public KItem(int itemheight, ArrayList elements)
		{
			this.itemheight = itemheight;
			this.elements = elements;
		}
		#endregion
	}
}
