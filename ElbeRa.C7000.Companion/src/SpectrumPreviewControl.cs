/*
 * Draws a read-only line chart of a spectrum. SetSpectrum copies the series, start wavelength and
 * step into fields and invalidates, and OnPaint rebuilds the whole plot from those fields on every
 * paint. Samples are scaled against the largest finite value so the peak reaches the top, and
 * points are spread evenly by sample index. Curve segments and the bottom strip are tinted by
 * WavelengthColor, whose channels DisplayComponent turns into 0–255 values.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using ElbeRa.C7000.Proof;

namespace ElbeRa.C7000.Companion
{
    internal sealed class SpectrumPreviewControl : Control
    {
        private List<float> _values = new List<float>();
        private int _startNanometers = 380;
        private int _incrementNanometers = 1;

        public SpectrumPreviewControl()
        {
            DoubleBuffered = true;
            BackColor = UiTheme.Field;
            ForeColor = UiTheme.Text;
            MinimumSize = new Size(300, 150);
            Height = 170;
            Dock = DockStyle.Top;
            AccessibleName = "Last measurement spectrum preview";
        }

        public void SetSpectrum(SpectrumSeries spectrum)
        {
            // The values are copied into a new list, so later changes to the caller's series do
            // not alter the drawing. A null spectrum or null value list leaves an empty list,
            // which paints the placeholder, and a null spectrum also restores the 380 nm start and
            // 1 nm step.
            _values = spectrum == null || spectrum.Values == null
                ? new List<float>()
                : new List<float>(spectrum.Values);
            _startNanometers = spectrum == null ? 380 : spectrum.StartNanometers;
            // The step is clamped to at least 1 nm, so with two or more samples the computed stop
            // wavelength is always above the start.
            _incrementNanometers = spectrum == null ? 1 : Math.Max(1, spectrum.IncrementNanometers);
            Invalidate();
        }

        internal static Color WavelengthColor(double wavelengthNanometers)
        {
            // Inputs are clamped to 380–780 nm, then each band ramps one channel linearly; for 560
            // nm red is (560 − 510) / 70 ≈ 0.714, green 1 and blue 0.
            double wavelength = Math.Max(380, Math.Min(780, wavelengthNanometers));
            double red;
            double green;
            double blue;

            if (wavelength < 440)
            {
                red = -(wavelength - 440) / 60;
                green = 0;
                blue = 1;
            }
            else if (wavelength < 490)
            {
                red = 0;
                green = (wavelength - 440) / 50;
                blue = 1;
            }
            else if (wavelength < 510)
            {
                red = 0;
                green = 1;
                blue = -(wavelength - 510) / 20;
            }
            else if (wavelength < 580)
            {
                red = (wavelength - 510) / 70;
                green = 1;
                blue = 0;
            }
            else if (wavelength < 645)
            {
                red = 1;
                green = -(wavelength - 645) / 65;
                blue = 0;
            }
            else
            {
                red = 1;
                green = 0;
                blue = 0;
            }

            double attenuation;
            // Brightness fades toward both ends: 0.3 at 380 and 780 nm, full from 420 to 700 nm,
            // and at 400 nm 0.3 + 0.7 × 20 / 40 = 0.65.
            if (wavelength < 420)
            {
                attenuation = 0.3 + 0.7 * (wavelength - 380) / 40;
            }
            else if (wavelength <= 700)
            {
                attenuation = 1;
            }
            else
            {
                attenuation = 0.3 + 0.7 * (780 - wavelength) / 80;
            }

            return Color.FromArgb(
                DisplayComponent(red, attenuation),
                DisplayComponent(green, attenuation),
                DisplayComponent(blue, attenuation));
        }

        private static int DisplayComponent(double value, double attenuation)
        {
            // Zero or negative channels return 0 directly, which also keeps Math.Pow away from a
            // negative base that would give NaN. For 560 nm red, 255 × 0.714^0.8 rounds to 195.
            if (value <= 0)
            {
                return 0;
            }

            // A mild display gamma keeps saturated wavelengths legible without implying colorimetry.
            return (int)Math.Round(255 * Math.Pow(value * attenuation, 0.8));
        }

        protected override void OnPaint(PaintEventArgs eventArgs)
        {
            base.OnPaint(eventArgs);
            Graphics graphics = eventArgs.Graphics;
            graphics.SmoothingMode = SmoothingMode.AntiAlias;

            // The plot leaves 48 px on the left for percentage labels, 14 px above, 16 px on the
            // right and 34 px below for wavelength labels; Math.Max keeps both sides at least 1 px
            // on a tiny control.
            Rectangle plot = new Rectangle(
                48,
                14,
                Math.Max(1, Width - 64),
                Math.Max(1, Height - 48));

            using (Pen grid = new Pen(Color.FromArgb(65, 78, 94), 1))
            {
                for (int step = 0; step <= 4; step++)
                {
                    int y = plot.Top + plot.Height * step / 4;
                    graphics.DrawLine(grid, plot.Left, y, plot.Right, y);
                }
            }

            using (Brush text = new SolidBrush(UiTheme.Muted))
            using (StringFormat alignRight = new StringFormat
            {
                Alignment = StringAlignment.Far,
                LineAlignment = StringAlignment.Center
            })
            {
                // The same y formula as the grid lines puts the labels 100, 75, 50, 25 and 0 on
                // the five lines.
                for (int step = 0; step <= 4; step++)
                {
                    int y = plot.Top + plot.Height * step / 4;
                    graphics.DrawString((100 - step * 25).ToString(),
                        Font,
                        text,
                        new RectangleF(0, y - 8, Math.Max(0, plot.Left - 6), 16),
                        alignRight);
                }
            }

            // With fewer than two samples there is no segment to draw, and returning here also
            // avoids dividing by Count − 1 = 0 when spacing points.
            if (_values.Count < 2)
            {
                using (Brush placeholder = new SolidBrush(UiTheme.Muted))
                {
                    graphics.DrawString("A complete test measurement will appear here.",
                        Font,
                        placeholder,
                        plot.Left + 12,
                        plot.Top + 12);
                }
                return;
            }

            // Only finite samples set the scale; DefaultIfEmpty(0) makes an all-NaN or
            // all-infinite series give 0, and any peak of 0 or below is replaced by 1 so samples
            // are never divided by zero or a negative peak.
            float maximum = _values
                .Where(value => !float.IsNaN(value) && !float.IsInfinity(value))
                .DefaultIfEmpty(0)
                .Max();
            if (maximum <= 0)
            {
                maximum = 1;
            }

            PointF[] points = new PointF[_values.Count];
            for (int index = 0; index < _values.Count; index++)
            {
                float normalized = _values[index] / maximum;
                // Non-finite ratios become 0 and the result is clamped to 0–1, so negative samples
                // sit on the baseline and nothing rises above the top edge.
                if (float.IsNaN(normalized) || float.IsInfinity(normalized))
                {
                    normalized = 0;
                }
                normalized = Math.Max(0, Math.Min(1, normalized));

                points[index] = new PointF(
                    plot.Left + (float)(plot.Width * index) / (_values.Count - 1),
                    plot.Bottom - plot.Height * normalized);
            }

            // stop is the wavelength of the last sample; for 401 samples from 380 nm at 1 nm it is
            // 780, so every fixed marker is drawn, and sample 200 lands halfway across.
            int stop = _startNanometers + (_values.Count - 1) * _incrementNanometers;
            int[] markers = new int[] { 380, 450, 500, 550, 600, 650, 700, 780 };
            using (Pen marker = new Pen(Color.FromArgb(42, 78, 94), 1))
            using (Brush markerText = new SolidBrush(UiTheme.Muted))
            using (StringFormat center = new StringFormat { Alignment = StringAlignment.Center })
            {
                foreach (int wavelength in markers)
                {
                    if (wavelength < _startNanometers || wavelength > stop)
                    {
                        continue;
                    }

                    float position = (float)(wavelength - _startNanometers)
                        / Math.Max(1, stop - _startNanometers);
                    float x = plot.Left + plot.Width * position;
                    graphics.DrawLine(marker, x, plot.Top, x, plot.Bottom);

                    string label = wavelength == markers[markers.Length - 1]
                        ? wavelength + " nm"
                        : wavelength.ToString();
                    RectangleF labelRectangle = new RectangleF(x - 28, plot.Bottom + 5, 56, 18);
                    // The shared StringFormat is changed on every pass, so each branch sets
                    // Alignment. A marker at the start is left-aligned from x and one at stop is
                    // right-aligned ending at x, keeping those labels inside the plot edges; only
                    // 780 carries the nm unit.
                    if (wavelength == _startNanometers)
                    {
                        center.Alignment = StringAlignment.Near;
                        labelRectangle.X = x;
                    }
                    else if (wavelength == stop)
                    {
                        center.Alignment = StringAlignment.Far;
                        labelRectangle.X = x - 56;
                    }
                    else
                    {
                        center.Alignment = StringAlignment.Center;
                    }

                    graphics.DrawString(label, Font, markerText, labelRectangle, center);
                }
            }

            using (GraphicsPath area = new GraphicsPath())
            {
                // The area runs from the bottom-left corner up to the first point, along the
                // curve, down to the bottom-right corner and closes along the baseline; alpha 24
                // keeps the fill faint behind the line.
                area.AddLine(plot.Left, plot.Bottom, points[0].X, points[0].Y);
                area.AddLines(points);
                area.AddLine(points[points.Length - 1].X, points[points.Length - 1].Y, plot.Right, plot.Bottom);
                area.CloseFigure();
                using (Brush fill = new SolidBrush(Color.FromArgb(24, 0, 190, 220)))
                {
                    graphics.FillPath(fill, area);
                }
            }

            // Each segment gets its own pen coloured by the wavelength of its end sample, so the
            // hue shifts along the axis, and round caps cover the joins between separately drawn
            // segments.
            for (int index = 1; index < points.Length; index++)
            {
                int wavelength = _startNanometers + index * _incrementNanometers;
                using (Pen line = new Pen(WavelengthColor(wavelength), 2.25f))
                {
                    line.StartCap = LineCap.Round;
                    line.EndCap = LineCap.Round;
                    graphics.DrawLine(line, points[index - 1], points[index]);
                }
            }

            // A spectral-color treatment makes the wavelength axis readable without
            // implying colorimetric certification or a calibrated display pipeline.
            float barTop = plot.Bottom - 3;
            // The 3 px strip reuses the per-sample colours at alpha 200, with each block at least
            // 1 px wide even when dense spectra put points closer than a pixel.
            for (int index = 1; index < points.Length; index++)
            {
                Color color = WavelengthColor(_startNanometers + index * _incrementNanometers);
                using (Brush bar = new SolidBrush(Color.FromArgb(200, color)))
                {
                    float width = Math.Max(1, points[index].X - points[index - 1].X);
                    graphics.FillRectangle(bar, points[index - 1].X, barTop, width, 3);
                }
            }
        }
    }
}
