/*
 * Defines a dark colour palette and factory methods that return newly built WinForms buttons,
 * labels and panels styled from it. The panel factories return RoundedSurface, a Panel whose
 * clipping region is rebuilt as a rounded rectangle whenever its size changes and whose paint
 * handler draws a one-pixel border along the same outline.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace ElbeRa.C7000.Companion
{
    internal static class UiTheme
    {
        /// <summary>
        /// Background, Hero, Card, Field and Divider step up in brightness, while Text, Muted and
        /// Subtle step down; the Soft colours serve as badge backgrounds behind their bright
        /// counterparts.
        /// </summary>
        public static readonly Color Background = Color.FromArgb(10, 15, 22);
        public static readonly Color Hero = Color.FromArgb(15, 23, 34);
        public static readonly Color Card = Color.FromArgb(20, 29, 41);
        public static readonly Color Field = Color.FromArgb(29, 40, 55);
        public static readonly Color Divider = Color.FromArgb(43, 57, 74);
        public static readonly Color Text = Color.FromArgb(244, 247, 251);
        public static readonly Color Muted = Color.FromArgb(165, 178, 194);
        public static readonly Color Subtle = Color.FromArgb(112, 129, 149);
        public static readonly Color Accent = Color.FromArgb(37, 166, 255);
        public static readonly Color AccentSoft = Color.FromArgb(19, 58, 88);
        public static readonly Color Success = Color.FromArgb(71, 204, 132);
        public static readonly Color SuccessSoft = Color.FromArgb(24, 69, 51);
        public static readonly Color Warning = Color.FromArgb(255, 190, 72);
        public static readonly Color Danger = Color.FromArgb(247, 104, 112);

        public static Button Button(string text, bool primary)
        {
            // Primary buttons use the Accent fill with near-black text, others the Field fill with
            // light text. UseVisualStyleBackColor is false so the flat BackColor is actually
            // painted, and MinimumSize keeps auto-sizing from shrinking a button below 38 px tall.
            return new Button
            {
                Text = text,
                AutoSize = true,
                AutoSizeMode = AutoSizeMode.GrowAndShrink,
                FlatStyle = FlatStyle.Flat,
                BackColor = primary ? Accent : Field,
                ForeColor = primary ? Color.FromArgb(7, 24, 38) : Text,
                Font = new Font("Segoe UI", 9.0F, FontStyle.Bold),
                Padding = new Padding(15, 8, 15, 8),
                Margin = new Padding(0, 0, 8, 8),
                MinimumSize = new Size(0, 38),
                Cursor = Cursors.Hand,
                UseVisualStyleBackColor = false,
                FlatAppearance =
                {
                    BorderSize = 0,
                    MouseOverBackColor = primary ? Color.FromArgb(69, 183, 255) : Color.FromArgb(42, 56, 74),
                    MouseDownBackColor = primary ? Color.FromArgb(19, 143, 224) : Color.FromArgb(34, 47, 63)
                }
            };
        }

        public static Label Label(string text, bool heading)
        {
            // Headings are 11 pt bold in the main text colour; other labels are 9 pt regular in
            // Muted.
            return new Label
            {
                Text = text,
                ForeColor = heading ? Text : Muted,
                Font = new Font("Segoe UI", heading ? 11.0F : 9.0F, heading ? FontStyle.Bold : FontStyle.Regular),
                AutoSize = true,
                Margin = new Padding(0, 3, 0, 3)
            };
        }

        public static Label Eyebrow(string text)
        {
            // The text is upper-cased with the invariant culture, so the result does not depend on
            // the current UI culture.
            return new Label
            {
                Text = text.ToUpperInvariant(),
                ForeColor = Accent,
                Font = new Font("Segoe UI", 8.5F, FontStyle.Bold),
                AutoSize = true,
                Margin = new Padding(0, 0, 0, 6)
            };
        }

        public static Label Badge(string text, bool positive)
        {
            // Positive badges use the success pair, others the accent pair.
            return new Label
            {
                Text = text.ToUpperInvariant(),
                ForeColor = positive ? Success : Accent,
                BackColor = positive ? SuccessSoft : AccentSoft,
                Font = new Font("Segoe UI", 8.5F, FontStyle.Bold),
                AutoSize = true,
                Padding = new Padding(9, 5, 9, 5),
                Margin = new Padding(0, 8, 0, 0)
            };
        }

        public static Panel CardPanel()
        {
            // The object is a RoundedSurface returned as Panel, so it gets the rounded clip and
            // border; cards use a 10 px radius, the hero panel 12 px.
            return new RoundedSurface
            {
                BackColor = Card,
                BorderColor = Divider,
                CornerRadius = 10,
                Padding = new Padding(20),
                Margin = new Padding(0, 0, 0, 14),
                AutoSize = true,
                AutoSizeMode = AutoSizeMode.GrowAndShrink,
                Dock = DockStyle.Top
            };
        }

        public static Panel HeroPanel()
        {
            return new RoundedSurface
            {
                BackColor = Hero,
                BorderColor = Divider,
                CornerRadius = 12,
                Padding = new Padding(24, 20, 20, 20),
                Margin = new Padding(0, 0, 0, 18),
                AutoSize = true,
                AutoSizeMode = AutoSizeMode.GrowAndShrink,
                Dock = DockStyle.Top
            };
        }
    }

    internal sealed class RoundedSurface : Panel
    {
        /// <summary>
        /// CornerRadius and BorderColor are only read during paint and resize, so setting them does
        /// not by itself rebuild the region or repaint.
        /// </summary>
        public int CornerRadius { get; set; }
        public Color BorderColor { get; set; }

        public RoundedSurface()
        {
            DoubleBuffered = true;
            // ResizeRedraw repaints the whole surface on resize so the border follows the new
            // outline.
            ResizeRedraw = true;
        }

        protected override void OnSizeChanged(EventArgs eventArgs)
        {
            base.OnSizeChanged(eventArgs);
            UpdateRegion();
        }

        protected override void OnPaint(PaintEventArgs eventArgs)
        {
            base.OnPaint(eventArgs);
            if (Width < 2 || Height < 2)
            {
                return;
            }

            eventArgs.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
            // The outline uses Width − 1 and Height − 1 so the 1 px pen lands inside the region,
            // which is built from the full size; a full-size path would have its right and bottom
            // edges clipped.
            using (GraphicsPath path = RoundedPath(new Rectangle(0, 0, Width - 1, Height - 1), CornerRadius))
            using (Pen border = new Pen(BorderColor, 1f))
            {
                eventArgs.Graphics.DrawPath(border, path);
            }
        }

        private void UpdateRegion()
        {
            if (Width < 2 || Height < 2)
            {
                return;
            }

            using (GraphicsPath path = RoundedPath(new Rectangle(0, 0, Width, Height), CornerRadius))
            {
                // The old region is disposed only after the new one is assigned, so the control is
                // never left holding a disposed region.
                Region old = Region;
                Region = new Region(path);
                if (old != null)
                {
                    old.Dispose();
                }
            }
        }

        private static GraphicsPath RoundedPath(Rectangle rectangle, int radius)
        {
            // The diameter is twice the radius but at least 2, so a radius of 10 gives 20 px
            // corner arcs and a radius of 0 still gives a valid arc size.
            int diameter = Math.Max(2, radius * 2);
            GraphicsPath path = new GraphicsPath();
            // Arcs go clockwise from the top-left corner at 180°, each sweeping 90°; GraphicsPath
            // joins consecutive arcs with straight edges and CloseFigure adds the final left edge.
            path.AddArc(rectangle.Left, rectangle.Top, diameter, diameter, 180F, 90F);
            path.AddArc(rectangle.Right - diameter, rectangle.Top, diameter, diameter, 270F, 90F);
            path.AddArc(rectangle.Right - diameter, rectangle.Bottom - diameter, diameter, diameter, 0F, 90F);
            path.AddArc(rectangle.Left, rectangle.Bottom - diameter, diameter, diameter, 90F, 90F);
            path.CloseFigure();
            return path;
        }
    }
}
