/*
 * Shows and edits the current image. RefreshDisplay takes the current row from the Images table's
 * CurrencyManager, loads its file into originalBm and bm, reapplies any saved region contrast to
 * bm, and sets the track bars from the saved contrast and brightness. Render draws bm through
 * ViewMatrix (zoom, pan, rotation, flips), adjusting every channel from the bar values, and adds
 * the registration lines and, on screen only, the drag rectangle and measurements. A left drag
 * either writes X0/Y0 into the row (panning) or, on release, has SaveROIContrast store a region
 * and call RefreshDisplay again. Navigation moves the CurrencyManager, refreshes and raises
 * ImageChanged.
 */
using System;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace Imaging
{
    // Display, painting, mouse handling and navigation of ClinicalImageViewer.
    public partial class ClinicalImageViewer
    {
        /// <summary>
        /// The patient/type key for which the two contrast tables were last filled; RefreshDisplay
        /// refills them only when the key changes or a table is absent, so moving between images of
        /// one type does not query again.
        /// </summary>
        private string contrastLoadedFor;

        /// <summary>Shows the current image of ds "Images": its file, saved contrast/brightness and ROI contrast, label and menu.</summary>
        public void RefreshDisplay()
        {
            // Any failure is passed to ErrorSender and swallowed, so the display may be left
            // partly updated.
            try
            {
                drImage = null;
                if (ds.Tables["Images"] is DataTable images)
                {
                    // The control's BindingContext gives the one CurrencyManager for this table,
                    // and navigation moves the same one, so Position is the current row; it is -1
                    // when the table is empty.
                    var cm = (CurrencyManager)BindingContext[images];
                    ImagePosition = cm.Position;
                    if (cm.Count > 0 && cm.Position > -1) drImage = ((DataRowView)cm.Current).Row;
                }
                // Both bitmaps are freed and nulled first, so a row with no file or no row at all
                // paints nothing but the missing-file text.
                if (originalBm != bm) originalBm?.Dispose();
                bm?.Dispose();
                bm = originalBm = null;
                ImageFilename = null;
                _imageMissing = false;
                if (drImage is not null)
                {
                    // The first file that exists, in PatientImage.GetFileName's order of extensions.
                    ImageFilename = new[] { ".jpg", ".png", ".bmp", ".gif", ".tif" }
                        .Select(ext => (ImageDirectory + drImage["ImageID"] + ext).Replace('\\', Path.DirectorySeparatorChar))
                        .FirstOrDefault(File.Exists);
                    _imageMissing = ImageFilename is null;
                    if (!_imageMissing)
                    {
                        // The bytes are read into memory and copied into a new Bitmap before the
                        // stream closes, so the file is not held open while it is shown.
                        using (var s = new MemoryStream(File.ReadAllBytes(ImageFilename)))
                        using (var img = Image.FromStream(s))
                            originalBm = new Bitmap(img);
                        // bm is the copy that ApplyContrastToImageUsingROI rewrites and Render
                        // draws; originalBm keeps the file's pixels.
                        bm = new Bitmap(originalBm.Width, originalBm.Height, PixelFormat.Format24bppRgb);
                        using (var g = Graphics.FromImage(bm)) g.DrawImage(originalBm, 0, 0, bm.Width, bm.Height);
                    }
                    string key = m_PatientID + "/" + m_ImageTypeID;
                    if (ds.Tables["ImageContrastBrightness"] is null || ds.Tables["ImageContrasting"] is null || contrastLoadedFor != key)
                    {
                        GetROIContrasting();
                        GetContrastBrightness();
                        contrastLoadedFor = key;
                    }
                    // Both views are sorted by ImageID so that Find can look up the current image;
                    // Find returns -1 when it has no row.
                    vueImageContrasting = new DataView(ds.Tables["ImageContrasting"], "", "ImageID", DataViewRowState.CurrentRows);
                    vueImageContrastBrightness = new DataView(ds.Tables["ImageContrastBrightness"], "", "ImageID", DataViewRowState.CurrentRows);
                    GetImageRegistrationPoints();

                    // The saved rectangle from (StartX, StartY) to (EndX, ENDY) is passed as its
                    // four corners, and bm is changed in place.
                    int roi = vueImageContrasting.Find(drImage["ImageID"]);
                    if (bm is not null && roi > -1)
                    {
                        DataRowView r = vueImageContrasting[roi];
                        int sx = Convert.ToInt32(r["StartX"]), sy = Convert.ToInt32(r["StartY"]), ex = Convert.ToInt32(r["EndX"]), ey = Convert.ToInt32(r["ENDY"]);
                        new Imaging.RegionOfInterest(new Point(sx, sy), new Point(ex, sy), new Point(ex, ey), new Point(sx, ey))
                            .ApplyContrastToImageUsingROI(ref bm, (Guid)drImage["ImageID"]);
                    }
                    int cb = vueImageContrastBrightness.Find(drImage["ImageID"]);
                    trkbarContrast.Value = cb > -1 ? Convert.ToInt32(vueImageContrastBrightness[cb]["Contrast"]) : 0;
                    trkbarBrightness.Value = cb > -1 ? Convert.ToInt32(vueImageContrastBrightness[cb]["Brightness"]) : 0;
                }
                UpdateContextMenu();
                Invalidate();
            }
            catch (Exception ex)
            {
                ErrorSender?.SendError("ClinicalImageViewer - RefreshDisplay", ex);
            }
        }

        /// <summary>
        /// Runs only for a live row. It refills the table with the saved values of every image of
        /// the current patient and type, which RefreshDisplay then looks up by ImageID.
        /// </summary>
        private void GetContrastBrightness()
        {
            if (drImage is not null && drImage.RowState != DataRowState.Detached && !(drImage.RowState == DataRowState.Deleted))
            {
                // The handler is attached only when Fill first creates the table, so later refills
                // do not attach it again.
                bool created = ds.Tables["ImageContrastBrightness"] is null;
                if (!created)
                    ds.Tables["ImageContrastBrightness"].Clear();
                daImageContrastBrightness = new System.Data.SqlClient.SqlDataAdapter("SELECT ImageContrastBrightnessID, ImageID, Contrast, Brightness FROM ImageContrastBrightness WHERE ImageID IN (SELECT ImageID FROM Images WHERE PatientID = @PatientID AND ImageTypeID = @ImageTypeID)", conSLDB);
                daImageContrastBrightness.SelectCommand.Parameters.AddWithValue("@PatientID", m_PatientID);
                daImageContrastBrightness.SelectCommand.Parameters.AddWithValue("@ImageTypeID", m_ImageTypeID);
                daImageContrastBrightness.Fill(ds, "ImageContrastBrightness");
                // The track bars add rows without a key: each new row gets its key here, so that it can be updated and deleted after it is saved.
                if (created)
                    ds.Tables["ImageContrastBrightness"].TableNewRow += (s, e) => e.Row["ImageContrastBrightnessID"] = Guid.NewGuid();
                // The builder attaches to the adapter and supplies insert, update and delete
                // commands built from the select, which includes the ImageContrastBrightnessID
                // key.
                System.Data.SqlClient.SqlCommandBuilder cb = new System.Data.SqlClient.SqlCommandBuilder(daImageContrastBrightness);
            }
        }

        /// <summary>
        /// Unlike MoveTo, this raises no ImageChanged; with no rows, Count - 1 is -1.
        /// </summary>
        private void GotoLastImage()
        {
            if (ds.Tables["Images"] is null) return;
            var cm = (CurrencyManager)BindingContext[ds.Tables["Images"]];
            cm.Position = cm.Count - 1;
            RefreshDisplay();
        }

        private void MoveTo(int position)
        {
            if (ds.Tables["Images"] is null || ds.Tables["Images"].Rows.Count == 0) return;
            var cm = (CurrencyManager)BindingContext[ds.Tables["Images"]];
            // The position is clamped, so with 3 rows MoveTo(int.MaxValue) lands on 2 and
            // MoveTo(-1) on 0. ImageChanged is raised even when the position does not change, as
            // with Next on the last image.
            cm.Position = Math.Max(0, Math.Min(position, cm.Count - 1));
            RefreshDisplay();
            ImageChanged?.Invoke(ImagePosition);
        }

        private void btnFirst_Click(object sender, EventArgs e) => MoveTo(0);
        private void btnPrevious_Click(object sender, EventArgs e) => MoveTo(ImagePosition - 1);
        private void btnNext_Click(object sender, EventArgs e) => MoveTo(ImagePosition + 1);
        private void btnLast_Click(object sender, EventArgs e) => MoveTo(int.MaxValue);

        private void SetMenuEditEnabledState()
        {
            mnuEdit.Enabled = ds.Tables["Images"] is not null && ds.Tables["Images"].Rows.Count > 0;
        }

        /// <summary>
        /// The timer runs only in Contrasting mode; that mode sets no cursor here, so it keeps the
        /// previous one.
        /// </summary>
        private void ChangeCursor()
        {
            tmrCursor.Enabled = MouseAction == MouseActions.Contrasting;
            if (MouseAction == MouseActions.Panning) Cursor = Cursors.Hand;
            else if (MouseAction == MouseActions.ROIContrast) Cursor = Cursors.Cross;
        }

        private void ShowContrastBars(bool visible)
        {
            trkbarContrast.Visible = trkbarBrightness.Visible = visible;
        }

        /// <summary>
        /// The buttons form one row 28 pixels above the bottom edge. With short texts narrowed to
        /// 30, the x positions are 4, 36, 68, 100 for the arrows and then 132, 190, 248, 306, 364.
        /// Hidden tool buttons keep their slots.
        /// </summary>
        private void PositionAndSizeObjects()
        {
            int x = 4, y = Height - 28;
            foreach (var b in new[] { btnFirst, btnPrevious, btnNext, btnLast, btnContrastBrightness, btnROIContrast, btnPan, OptimalButton, PatientButton })
            {
                if (b.Text.Length < 3) b.Width = 30;
                b.Location = new Point(x, y);
                x += b.Width + 2;
            }
            btnContrastBrightness.Visible = btnROIContrast.Visible = btnPan.Visible = OptimalButton.Visible = PatientButton.Visible = blnShowToolButtons;
            trkbarContrast.SetBounds(Width - 94, 30, 45, Height - 70);
            trkbarBrightness.SetBounds(Width - 47, 30, 45, Height - 70);
            lblImageInfo.Location = new Point(4, 4);
            AdjustLabel.Location = new Point(Width - AdjustLabel.Width - 4, 4);
            noTypeError.Top = noSubsequent.Top = Height / 2;
            noSubsequent.Left = (Width - noSubsequent.Width) / 2;
            mouser.Location = new Point(4, 24);
        }

        private void UpdateContextMenu()
        {
            // id is null when there is no row or the row is detached or deleted; with no id, both
            // reset items are disabled.
            object id = drImage?.RowState is DataRowState.Detached or DataRowState.Deleted or null ? null : drImage["ImageID"];
            bool roi = id is not null && vueImageContrasting?.Find(id) > -1;
            mnu_ResetROIContrast.Enabled = roi;
            mnu_ResetContrastBrightness.Enabled = id is not null && vueImageContrastBrightness?.Find(id) > -1;
            mnuDisplayWhenAdjust.Checked = m_adjustFlag;
            // "Adjusted" shows only while the menu flag is on and the image has a saved region or
            // a non-zero bar.
            AdjustLabel.Visible = m_adjustFlag && id is not null && (roi || trkbarContrast.Value != 0 || trkbarBrightness.Value != 0);
            OptimalButton.BackColor = m_ShowOptimalLine ? Color.LightGreen : SystemColors.Control;
            PatientButton.BackColor = m_ShowActualLine ? Color.LightSalmon : SystemColors.Control;
            SetLabel();
        }

        private void mnuDisplayWhenAdjust_Click(object sender, EventArgs e)
        {
            m_adjustFlag = !m_adjustFlag;
            UpdateContextMenu();
        }

        /// <summary>The label: patient, image type, date, position and reviewed state of the current image.</summary>
        public void SetLabel()
        {
            // With three images, the last one shown and Reviewed false, the text ends "- 3 of 3 -
            // not reviewed". Only a Reviewed value equal to true drops that suffix, so DBNull
            // counts as not reviewed. When there is no Patients row, the name parts are blank.
            if (drImage is null || drImage.RowState is DataRowState.Detached or DataRowState.Deleted)
            {
                lblImageInfo.Text = "";
                return;
            }
            DataRow p = ds.Tables["Patients"]?.Rows.Count > 0 ? ds.Tables["Patients"].Rows[0] : null;
            lblImageInfo.Text = string.Format("{0} {1} - {2} - {3:dd/MM/yyyy HH:mm} - {4} of {5}{6}", p?["KnownAs"], p?["LastName"],
                drImage["Name"], drImage["Date"], ImagePosition + 1, ds.Tables["Images"].Rows.Count, Equals(drImage["Reviewed"], true) ? "" : " - not reviewed");
        }

        /// <summary>The current image's rows of ds "Measurements", by name; painted while mnuShowMeasurements is checked.</summary>
        private void BuildMeasurementsTable()
        {
            // Clone copies only the columns. Rows are matched to the image through their Expr5
            // column and kept in Name order; with no Measurements table, measurements is null and
            // nothing is painted.
            measurements = ds.Tables["Measurements"]?.Clone();
            if (measurements is not null && drImage is not null && drImage.RowState != DataRowState.Detached)
                foreach (DataRow r in ds.Tables["Measurements"].Select("", "Name"))
                    if (Equals(r["Expr5"], drImage["ImageID"])) measurements.ImportRow(r);
            Invalidate();
        }

        /// <summary>Writes the current image as a JPEG: with fullImage its whole bitmap at its own size, else as the control shows it; both with flips, rotation, contrast and brightness.</summary>
        public void SaveRenderedImage(string path, bool fullImage)
        {
            // There is no bitmap when the file is missing or there is no current row.
            if (bm is null) throw new InvalidOperationException("No image to render: " + (ImageFilename ?? "no file for the current image"));
            SizeF full = RotatedSize();
            // The full-image size is the rotated bounding box, so a 60 x 40 image turned 90
            // degrees gives a 40 x 60 JPEG. Clearing with BackColor fills the corners that a
            // rotation leaves uncovered.
            using (var output = fullImage ? new Bitmap((int)Math.Round(full.Width), (int)Math.Round(full.Height), PixelFormat.Format24bppRgb)
                                          : new Bitmap(Width, Height, PixelFormat.Format24bppRgb))
            {
                using (var g = Graphics.FromImage(output))
                {
                    g.Clear(BackColor);
                    Render(g, fullImage);
                }
                using (var f = File.Create(path)) output.Save(f, ImageFormat.Jpeg);
            }
        }

        /// <summary>
        /// Falls back to dflt when there is no row, the table lacks the column, or the value is
        /// DBNull; a missing FlipX therefore means no flip.
        /// </summary>
        private float Value(string column, float dflt) =>
            drImage is not null && drImage.Table.Columns.Contains(column) && drImage[column] is not DBNull ? Convert.ToSingle(drImage[column]) : dflt;

        /// <summary>
        /// The bounding box of the image turned by Rotation degrees: 60 x 40 at 90 gives 40 x 60,
        /// and 40 x 40 at 45 gives about 56.6 x 56.6.
        /// </summary>
        private SizeF RotatedSize()
        {
            double a = Value("Rotation", 0) * Math.PI / 180, w = bm.Width, h = bm.Height;
            return new SizeF((float)(Math.Abs(w * Math.Cos(a)) + Math.Abs(h * Math.Sin(a))), (float)(Math.Abs(w * Math.Sin(a)) + Math.Abs(h * Math.Cos(a))));
        }

        /// <summary>Image pixels to drawing coordinates: zoom and pan (LocalZoom, LocalX0, LocalY0), rotation about the centre, flips.</summary>
        private Matrix ViewMatrix(bool fullImage)
        {
            // On screen the default zoom fits the whole image, so a 40 x 40 image in the 480 x 640
            // control is drawn at 12.
            float w = bm.Width, h = bm.Height;
            float zoom = fullImage ? 1 : Value("LocalZoom", Math.Min(Width / w, Height / h));
            float x0 = fullImage ? (RotatedSize().Width - w) / 2 : Value("LocalX0", xOffset);
            float y0 = fullImage ? (RotatedSize().Height - h) / 2 : Value("LocalY0", 0);
            // Matrix methods prepend by default, so a point is first moved so the image centre is
            // at the origin, then scaled (with flip signs), rotated, and moved to x0 + w * zoom /
            // 2. The centre lands where an unrotated image placed at (x0, y0) would have it; for
            // the full image that is the centre of the rotated box.
            var m = new Matrix();
            m.Translate(x0 + w * zoom / 2, y0 + h * zoom / 2);
            m.Rotate(Value("Rotation", 0));
            m.Scale(zoom * Value("FlipX", 1), zoom * Value("FlipY", 1));
            m.Translate(-w / 2, -h / 2);
            return m;
        }

        private void ClinicalImageViewer_Paint(object sender, PaintEventArgs e) => Render(e.Graphics, false);

        private void Render(Graphics g, bool fullImage)
        {
            if (bm is null)
            {
                if (_imageMissing) g.DrawString("Image file missing", Font, Brushes.Red, 10, 30);
                return;
            }
            // The saved state is restored after the image and lines, so the ROI rectangle and
            // measurement text below use control coordinates.
            GraphicsState state = g.Save();
            g.InterpolationMode = InterpolationMode.HighQualityBicubic;
            using (Matrix m = ViewMatrix(fullImage)) g.MultiplyTransform(m);
            // c scales and b shifts each 0-255 channel. The (1 - c) / 2 term keeps mid-grey 127.5
            // fixed when contrast changes. Contrast 30 and brightness -40 give c = 1.3 and b =
            // (-0.4 - 0.15) * 255 = -140.25; both bars at 0 give c = 1 and b = 0, which leaves the
            // pixels unchanged.
            float c = 1 + trkbarContrast.Value / 100f, b = (trkbarBrightness.Value / 100f + (1 - c) / 2) * 255;
            // Each channel c * v + b, stopped at 0 and 255 (libgdiplus wraps a ColorMatrix's results below 0).
            using (var adjusted = bm.Clone(new Rectangle(0, 0, bm.Width, bm.Height), PixelFormat.Format24bppRgb))
            {
                // The clone is 24-bit, so every byte is one channel, and the loop changes it
                // rather than bm; the loop also passes over row padding, which is not drawn.
                BitmapData bd = adjusted.LockBits(new Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);
                byte[] rgbValues = new byte[bd.Stride * bd.Height];
                System.Runtime.InteropServices.Marshal.Copy(bd.Scan0, rgbValues, 0, rgbValues.Length);
                for (int i = 0; i < rgbValues.Length; i++) rgbValues[i] = (byte)Math.Max(0, Math.Min(255, c * rgbValues[i] + b));
                System.Runtime.InteropServices.Marshal.Copy(rgbValues, 0, bd.Scan0, rgbValues.Length);
                adjusted.UnlockBits(bd);
                g.DrawImage(adjusted, new Rectangle(0, 0, bm.Width, bm.Height), 0, 0, bm.Width, bm.Height, GraphicsUnit.Pixel);
            }
            // The pen width is divided by zoom so that, after the transform scales it, lines are
            // about 2 screen pixels wide.
            DrawRegistrationLines(g, fullImage ? 1 : Value("LocalZoom", 1));
            g.Restore(state);
            // Saved images stop here, so they carry neither the drag rectangle nor the measurement
            // text.
            if (fullImage) return;
            // Min and Abs make the rectangle the same whichever way the drag goes.
            if (mouseDragging && MouseAction == MouseActions.ROIContrast)
                using (var pen = new Pen(Color.Yellow) { DashStyle = DashStyle.Dash })
                    g.DrawRectangle(pen, Math.Min(mouseStart.X, mouseLast.X), Math.Min(mouseStart.Y, mouseLast.Y), Math.Abs(mouseLast.X - mouseStart.X), Math.Abs(mouseLast.Y - mouseStart.Y));
            if (mnuShowMeasurements.Checked && measurements is not null)
            {
                // y grows by 16 before each line, so with n rows the first is drawn at Height - 56
                // - 16(n - 1) + 16 and the last at Height - 40, just above the button row.
                float y = Height - 40 - 16 * measurements.Rows.Count;
                foreach (DataRow r in measurements.Rows)
                    g.DrawString(string.Format("{0}: {1} {2} (optimal {3})", r["Name"], r["Value"], r["Units"], r["Optimal"]), Font, Brushes.Yellow, 4, y += 16);
            }
        }

        /// <summary>The patient's line through the registration points, and the optimal (plumb) line through the first point.</summary>
        private void DrawRegistrationLines(Graphics g, float zoom)
        {
            // Points are the current image's rows in Ordinal order, in image pixels, since they
            // are drawn under the view transform; rows with a null x or y are skipped.
            if (!(m_ShowActualLine || m_ShowOptimalLine) || ds.Tables["ImageRegistrationPoints"] is null || drImage is null) return;
            PointF[] p = ds.Tables["ImageRegistrationPoints"].Select("", "Ordinal")
                .Where(r => Equals(r["ImageID"], drImage["ImageID"]) && r["x"] is not DBNull && r["y"] is not DBNull)
                .Select(r => new PointF(Convert.ToSingle(r["x"]), Convert.ToSingle(r["y"]))).ToArray();
            // One usable point draws neither line.
            if (p.Length < 2) return;
            if (m_ShowActualLine)
                using (var path = new GraphicsPath())
                using (var pen = new Pen(Color.Red, 2 / zoom))
                {
                    path.AddLines(p);
                    DoDrawPath(g, pen, path);
                }
            if (m_ShowOptimalLine)
                using (var path = new GraphicsPath())
                using (var pen = new Pen(Color.Lime, 2 / zoom))
                {
                    // The optimal line is vertical at the first point's x and spans the points'
                    // lowest to highest y; points (5, 5) and (5, 25) give x 5 from 5 to 25.
                    path.AddLine(p[0].X, p.Min(q => q.Y), p[0].X, p.Max(q => q.Y));
                    DoDrawPath(g, pen, path);
                }
        }

        private void ClinicalImageViewer_MouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Left || drImage is null || bm is null) return;
            mouseStart = mouseLast = e.Location;
            // Contrasting mode starts no drag, so move and up do nothing in it.
            mouseDragging = MouseAction != MouseActions.Contrasting;
        }

        private void ClinicalImageViewer_MouseMove(object sender, MouseEventArgs e)
        {
            if (debugging) mouser.Text = e.Location.ToString();
            if (!mouseDragging) return;
            // Each move adds only the change since the previous event, scaled by the control's
            // size: 64 pixels right in a 640-high control adds 0.1 to X0. The row changes at once
            // but reaches the database only when it is saved. In ROI mode, moving only updates
            // mouseLast for the rectangle.
            if (MouseAction == MouseActions.Panning)
            {
                // X0 is in control heights and Y0 in control widths (see LocalX0 and LocalY0).
                drImage["X0"] = Value("X0", 0) + (e.X - mouseLast.X) / (double)Height;
                drImage["Y0"] = Value("Y0", 0) + (e.Y - mouseLast.Y) / (double)Width;
            }
            mouseLast = e.Location;
            Invalidate();
        }

        private void ClinicalImageViewer_MouseUp(object sender, MouseEventArgs e)
        {
            if (!mouseDragging) return;
            mouseDragging = false;
            if (MouseAction == MouseActions.ROIContrast) SaveROIContrast(mouseStart, e.Location);
            Invalidate();
        }

        /// <summary>Saves the dragged-out region, in image pixels, as the image's ImageContrasting row and applies it.</summary>
        private void SaveROIContrast(Point a, Point b)
        {
            // The inverted view matrix maps both control points back to image pixels: a drag from
            // 160 to 480 at zoom 16 with no offset becomes pixels 10 to 30.
            var p = new[] { new PointF(a.X, a.Y), new PointF(b.X, b.Y) };
            using (Matrix m = ViewMatrix(false))
            {
                m.Invert();
                m.TransformPoints(p);
            }
            // Rounds and clamps to 0..max-1, so with width 40, 31.4 gives 31, -3 gives 0 and 45
            // gives 39.
            int Clamp(float v, int max) => (int)Math.Max(0, Math.Min(Math.Round(v), max - 1));
            int sx = Clamp(Math.Min(p[0].X, p[1].X), bm.Width), ex = Clamp(Math.Max(p[0].X, p[1].X), bm.Width);
            int sy = Clamp(Math.Min(p[0].Y, p[1].Y), bm.Height), ey = Clamp(Math.Max(p[0].Y, p[1].Y), bm.Height);
            // A click, or a region under 2 pixels wide or high, saves nothing.
            if (ex - sx < 2 || ey - sy < 2) return;
            int i = vueImageContrasting.Find(drImage["ImageID"]);
            // An existing region for the image is overwritten; otherwise a new row gets a new key
            // and the image's IDs.
            DataRow r = i > -1 ? vueImageContrasting[i].Row : ds.Tables["ImageContrasting"].NewRow();
            if (i < 0)
            {
                r["ImageContrastID"] = Guid.NewGuid();
                r["ImageID"] = drImage["ImageID"];
                r["ImageTypeID"] = drImage["ImageTypeID"];
            }
            r["StartX"] = sx; r["StartY"] = sy; r["EndX"] = ex; r["ENDY"] = ey;
            if (i < 0) ds.Tables["ImageContrasting"].Rows.Add(r);
            // The row is written at once; a failure is reported, not thrown, and RefreshDisplay
            // still runs, reloading the file and applying whatever region the table holds.
            try
            {
                daImageContrasting.Update(ds, "ImageContrasting");
            }
            catch (Exception ex2)
            {
                ErrorSender?.SendError("ClinicalImageViewer - SaveROIContrast", ex2);
            }
            RefreshDisplay();
        }
    }
}
