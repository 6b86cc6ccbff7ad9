/*
 * Exercises the viewer against a real database and an image folder. Each test seeds its own
 * patient, image type and images with Seed, writing rows through Scalar and PNG files through
 * GDI+, and then drives a Viewer subclass that reaches private fields and handlers by reflection
 * and simulates mouse drags. Assertions read back the label, bitmaps, data set tables and database
 * rows. Several of them trace pixel values through the contrast, brightness and region arithmetic,
 * and tolerate JPEG loss with ranges. Every seed uses new GUIDs, so tests do not collide on keys.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using DAL;
using Xunit;

namespace Imaging.Tests
{
    // Needs the database through the SQL Server stand-in (start-services.sh) and an X display (xvfb-run).
    public class ClinicalImageViewerTests
    {
        /// <summary>
        /// The folder Seed writes image files into: Images under the DataStoragePath stored in
        /// SystemSettings.
        /// </summary>
        static readonly string Images;

        /// <summary>
        /// Runs once before any test: it opens the data-layer connection and creates the folder if
        /// it does not exist.
        /// </summary>
        static ClinicalImageViewerTests()
        {
            Connection.InitializeUserConnection(SqlUsers.SlApps.Workstation, false);
            Images = Path.Combine(Convert.ToString(Scalar("SELECT DataStoragePath FROM SystemSettings")), "Images");
            Directory.CreateDirectory(Images);
        }

        class Viewer : ClinicalImageViewer
        {
            /// <summary>
            /// Each viewer uses the same connection string as Scalar, so it reads the rows the test
            /// has just written.
            /// </summary>
            public Viewer() => SQLConnectionString = Properties.SlbeConnectionString;
            /// <summary>
            /// A single move carries the whole displacement, so a pan is added in one step and an
            /// ROI drag ends at (x1, y1).
            /// </summary>
            public void Drag(int x0, int y0, int x1, int y1)
            {
                OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, x0, y0, 0));
                OnMouseMove(new MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0));
                OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0));
            }
            /// <summary>
            /// The fields are private to ClinicalImageViewer, so they are looked up on that type
            /// rather than on the subclass; a wrong name fails with an exception.
            /// </summary>
            public T Get<T>(string field) => (T)typeof(ClinicalImageViewer).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(this);
            public object Call(string method, params object[] args) =>
                typeof(ClinicalImageViewer).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(this, args);
            /// <summary>
            /// Calls a private handler by name as if the viewer itself had raised it.
            /// </summary>
            public void Click(string handler) => Call(handler, this, EventArgs.Empty);
            public string Label => Get<Label>("lblImageInfo").Text;
            public DataTable Table(string name) => Get<DataSet>("ds").Tables[name];
        }

        static object Scalar(string sql, params object[] args)
        {
            using var con = new SqlConnection(Properties.SlbeConnectionString);
            using var cmd = new SqlCommand(sql, con);
            // Arguments bind by position to @p0, @p1 and so on. ExecuteScalar returns null when no
            // row comes back, which the ROI reset check relies on.
            for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i]);
            con.Open();
            return cmd.ExecuteScalar();
        }

        // A patient with n images of a new image type, a day apart; each image a w x h grey ramp 100 + x, as a PNG file.
        static (Guid patient, Guid type, Guid[] images) Seed(int n, int w = 40, int h = 40)
        {
            Guid patient = Guid.NewGuid(), type = Guid.NewGuid();
            Scalar("INSERT INTO Patients (PatientID, FirstName, LastName, KnownAs) VALUES (@p0, 'Ann', 'Lee', 'Annie')", patient);
            Scalar("INSERT INTO ImageTypes (ImageTypeID, Name) VALUES (@p0, 'Lateral')", type);
            var ids = Enumerable.Range(0, n).Select(_ => Guid.NewGuid()).ToArray();
            for (int i = 0; i < n; i++)
            {
                // Zoom 1/40, X0 and Y0 of 0, flips of 1 and Reviewed 0 are the stored values later
                // tests count on.
                Scalar("INSERT INTO Images (ImageID, ImageTypeID, PatientID, [Date], Reviewed, Analysed, DICOMOriginal, Rotation, X0, Y0, Zoom, FlipX, FlipY) " +
                       "VALUES (@p0, @p1, @p2, @p3, 0, 1, 0, 0, 0, 0, @p4, 1, 1)", ids[i], type, patient, Date(i), 1.0 / 40);
                using var b = new Bitmap(w, h, PixelFormat.Format24bppRgb);
                // The value rises by one per column, 100 at x 0 up to 139 at x 39 with the default
                // width, the same in every row and channel.
                for (int x = 0; x < w; x++)
                    for (int y = 0; y < h; y++) b.SetPixel(x, y, Color.FromArgb(100 + x, 100 + x, 100 + x));
                using var f = File.Create(Path.Combine(Images, ids[i] + ".png"));
                b.Save(f, ImageFormat.Png);
            }
            return (patient, type, ids);
        }

        static DateTime Date(int i) => new DateTime(2024, 3, 1).AddDays(i);
        /// <summary>
        /// Uses SetLabel's date format, so tests can match label text.
        /// </summary>
        static string Day(int i) => string.Format("{0:dd/MM/yyyy HH:mm}", Date(i));
        /// <summary>
        /// The ImageIDs of the viewer's Images table, in row order.
        /// </summary>
        static List<Guid> Shown(Viewer v) => v.Table("Images").Rows.Cast<DataRow>().Select(r => (Guid)r["ImageID"]).ToList();

        [Fact]
        public void ShowImage_ForPatientAndType_ShowsTheLastImage()
        {
            var (patient, type, ids) = Seed(3);
            var v = new Viewer();
            v.ShowImage(patient, type);
            // With only patient and type, the viewer lands on the last image, and the label says 3
            // of 3 and not reviewed because Seed stored Reviewed as 0.
            Assert.Equal(ids[2], v.getCurrentImage());
            Assert.NotNull(v.Get<Bitmap>("bm"));
            Assert.Equal($"Annie Lee - Lateral - {Day(2)} - 3 of 3 - not reviewed", v.Label);
            Assert.False(v.Get<Label>("noTypeError").Visible);
        }

        [Fact]
        public void OtherShowImageForms_SelectTheirImages()
        {
            var (patient, type, ids) = Seed(3);
            var positions = new List<int>();
            var v = new Viewer();
            v.ImageChanged += positions.Add;
            // Showing a given image raises ImageChanged once, with its position 0.
            v.ShowImage(patient, type, ids[0], 0);
            Assert.Equal(ids[0], v.getCurrentImage());
            Assert.Equal(new[] { 0 }, positions);

            v = new Viewer();
            v.ShowImage(ids[1], true);
            Assert.Equal(new[] { ids[1] }, Shown(v));
            Assert.NotNull(v.Get<Bitmap>("bm"));
            v = new Viewer();
            v.ShowImage(ids[1], 0);
            Assert.Equal(new[] { ids[1] }, Shown(v));
            v = new Viewer();
            v.ShowImage(ids[2], patient, type);
            Assert.Equal(ids[2], v.getCurrentImage());

            v = new Viewer();
            v.ShowImageInitialOnly(patient, type);
            Assert.Equal(new[] { ids[0] }, Shown(v));
            v = new Viewer();
            v.ShowImageExceptInitial(patient, type);
            Assert.Equal(new[] { ids[1], ids[2] }, Shown(v));
            Assert.Equal(ids[2], v.getCurrentImage());
            v = new Viewer();
            // The count 2 keeps the first two images; the next test shows that 1 keeps only the
            // first.
            v.ShowImageRemainingImages(patient, type, 2);
            Assert.Equal(new[] { ids[0], ids[1] }, Shown(v));
        }

        [Fact]
        public void ShowImageForms_OnAReusedViewer_ShowOnlyTheirOwnImages()
        {
            var (p1, t1, a) = Seed(3);
            var (p2, t2, b) = Seed(2);
            // One viewer is reused, so each call must replace the previous call's rows rather than
            // add to them.
            var v = new Viewer();
            v.ShowImageInitialOnly(p1, t1);
            v.ShowImageExceptInitial(p1, t1);
            Assert.Equal(new[] { a[1], a[2] }, Shown(v));
            v.ShowImageRemainingImages(p1, t1, 1);
            Assert.Equal(new[] { a[0] }, Shown(v));
            v.ShowImage(p2, t2, b[0], 0);
            Assert.Equal(b, Shown(v));
            Assert.Equal(b[0], v.getCurrentImage());
            v.ShowImage(a[1], true);
            Assert.Equal(new[] { a[1] }, Shown(v));
            v.ShowImage(b[1], 0);
            Assert.Equal(new[] { b[1] }, Shown(v));
            v.ShowImage(a[2], p1, t1);
            Assert.Equal(new[] { a[2] }, Shown(v));
            v.ShowImage(p1, t1);
            Assert.Equal(a, Shown(v));
        }

        [Fact]
        public void NoImages_ShowsNoTypeError_AndExceptInitialShowsNoSubsequent()
        {
            var (patient, type, _) = Seed(1);
            var v = new Viewer();
            // A new type has no images, so noTypeError shows and the label is empty because there
            // is no current row.
            v.ShowImage(patient, Guid.NewGuid());
            Assert.True(v.Get<Label>("noTypeError").Visible);
            Assert.Equal("", v.Label);
            v = new Viewer();
            // A single image leaves nothing after the initial one.
            v.ShowImageExceptInitial(patient, type);
            Assert.True(v.Get<Label>("noSubsequent").Visible);
        }

        [Fact]
        public void Navigation_RaisesImageChanged_AndTheLabelShowsTheImage()
        {
            var (patient, type, ids) = Seed(3);
            var v = new Viewer();
            v.ShowImage(patient, type);
            var positions = new List<int>();
            v.ImageChanged += positions.Add;
            v.Click("btnFirst_Click");
            Assert.Equal(ids[0], v.getCurrentImage());
            Assert.Contains($"{Day(0)} - 1 of 3", v.Label);
            v.Click("btnNext_Click");
            v.Click("btnLast_Click");
            v.Click("btnNext_Click");
            v.Click("btnPrevious_Click");
            // First gives 0 and Next gives 1. Last clamps int.MaxValue to 2, Next clamps 3 to 2
            // and still raises the event, and Previous gives 1.
            Assert.Equal(new[] { 0, 1, 2, 2, 1 }, positions);
            Assert.Contains($"{Day(1)} - 2 of 3", v.Label);
        }

        [Fact]
        public void ContrastAndBrightness_AreSavedOnSaveChanges_AndResetByTheMenu()
        {
            var (patient, type, ids) = Seed(2);
            var v = new Viewer();
            v.ShowImage(patient, type);
            // The bars are set while the last image (ids[1]) is current; moving away and saving
            // must store exactly one row for it, with contrast 30 and brightness -20.
            v.Get<TrackBar>("trkbarContrast").Value = 30;
            v.Get<TrackBar>("trkbarBrightness").Value = -20;
            v.Click("btnFirst_Click");
            v.SaveChanges();
            Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM ImageContrastBrightness WHERE ImageID IN (@p0, @p1)", ids[0], ids[1])));
            Assert.Equal(-20, Convert.ToInt32(Scalar("SELECT Brightness FROM ImageContrastBrightness WHERE ImageID = @p0 AND Contrast = 30", ids[1])));
            v.Click("btnLast_Click");
            Assert.Equal(30, v.Get<TrackBar>("trkbarContrast").Value);
            // Resetting sets both bars to 0, and the next save deletes the image's row.
            v.Click("mnu_ResetContrastBrightness_Click");
            Assert.Equal(0, v.Get<TrackBar>("trkbarBrightness").Value);
            v.SaveChanges();
            Assert.Equal(0L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM ImageContrastBrightness WHERE ImageID = @p0", ids[1])));
        }

        // The image as SaveRenderedImage writes it for letters, read back.
        static Bitmap Rendered(Viewer v)
        {
            // Full-image mode at the image's own size. The JPEG is read through memory so that the
            // file can be deleted at once.
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".jpg");
            v.SaveRenderedImage(path, true);
            var b = new Bitmap(new MemoryStream(File.ReadAllBytes(path)));
            File.Delete(path);
            return b;
        }

        [Fact]
        public void ContrastAndBrightness_StopEachChannelAtBlack()
        {
            var (patient, type, _) = Seed(1);
            var v = new Viewer();
            v.ShowImage(patient, type);
            // These give c = 1.3 and b = (-0.4 - 0.15) * 255 = -140.25.
            v.Get<TrackBar>("trkbarContrast").Value = 30;
            v.Get<TrackBar>("trkbarBrightness").Value = -40;
            Bitmap b = Rendered(v);
            Assert.InRange(b.GetPixel(1, 20).R, 0, 8);     // 101 * 1.3 - 140: below 0, so black
            Assert.InRange(b.GetPixel(39, 20).R, 32, 48);  // 139 * 1.3 - 140 = 40
        }

        [Fact]
        public void ShowImageById_AppliesTheImagesSavedAdjustments_AndNamesItsPatient()
        {
            var (_, type, ids) = Seed(1);
            Scalar("INSERT INTO ImageContrastBrightness (ImageContrastBrightnessID, ImageID, Contrast, Brightness) VALUES (@p0, @p1, 0, 20)", Guid.NewGuid(), ids[0]);
            Scalar("INSERT INTO ImageContrasting (ImageContrastID, ImageID, ImageTypeID, StartX, StartY, EndX, ENDY) VALUES (@p0, @p1, @p2, 10, 10, 30, 30)", Guid.NewGuid(), ids[0], type);
            var v = new Viewer();
            // Only the image ID is given, yet the saved brightness 20 (b = 51) and region 10 to 30
            // are applied, and the label names the seeded patient and type.
            v.ShowImage(ids[0], true);
            Assert.InRange(Rendered(v).GetPixel(1, 20).R, 43, 59);  // 101: black by the ROI, then + 0.2 * 255
            Assert.StartsWith("Annie Lee - Lateral", v.Label);
        }

        [Fact]
        public void RoiContrast_IsSavedAppliedAndReset()
        {
            var (patient, type, ids) = Seed(1);
            var v = new Viewer();
            v.ShowImage(patient, type);
            // ROI mode makes the drag draw a region instead of panning.
            v.Click("btnROIContrast_Click");
            v.Drag(160, 160, 480, 480); // Zoom 1/40 of a 640 high control: 16 screen pixels an image pixel, so image pixels 10..30
            Assert.Equal("10 10 30 30", string.Join(" ", new[] { "StartX", "StartY", "EndX", "EndY" }.Select(c => Scalar($"SELECT {c} FROM ImageContrasting WHERE ImageID = @p0", ids[0]))));
            Bitmap bm = v.Get<Bitmap>("bm");
            Assert.InRange(bm.GetPixel(10, 20).R, 0, 8);      // 110, the region's darkest, becomes black
            Assert.InRange(bm.GetPixel(30, 20).R, 247, 255);  // 130, its brightest, becomes white
            v.Click("mnu_ResetROIContrast_Click");
            Assert.Null(Scalar("SELECT StartX FROM ImageContrasting WHERE ImageID = @p0", ids[0]));
            // After the reset, bm is reloaded from the file without a region, so column 10 is back
            // to its file value 110.
            Assert.Equal(110, v.Get<Bitmap>("bm").GetPixel(10, 20).R);
        }

        [Fact]
        public void ResetZoomFlipAndReviewedState_WriteTheImagesRow_AndReviewedMarksAll()
        {
            var (patient, type, ids) = Seed(2);
            // Only the second image is flipped and zoomed, and it is the one ShowImage makes
            // current.
            Scalar("UPDATE Images SET FlipX = -1, FlipY = -1, Zoom = 0.5 WHERE ImageID = @p0", ids[1]);
            var v = new Viewer();
            v.ShowImage(patient, type);
            // 64 / 640 = 0.1 is added to X0.
            v.Drag(100, 100, 164, 100); // panning: 64 of the control's 640 height
            v.SaveChanges();
            Assert.Equal(0.1, Convert.ToDouble(Scalar("SELECT X0 FROM Images WHERE ImageID = @p0", ids[1])), 6);
            v.ResetZoom();
            v.ResetFlip();
            v.ChangeReviewedState();
            // Expected after the calls: X0 back to 0, Zoom back to the seeded 1/40 (0.025), both
            // flips 1, and Reviewed now true. No SaveChanges follows, so these calls must write
            // the row themselves.
            Assert.Equal("0 0.025 1 1 True", string.Join(" ", new[] { "X0", "Zoom", "FlipX", "FlipY", "Reviewed" }.Select(c => Convert.ToString(Scalar($"SELECT {c} FROM Images WHERE ImageID = @p0", ids[1]), System.Globalization.CultureInfo.InvariantCulture))));
            // Every loaded image becomes reviewed, so the current one loses the label suffix.
            v.reviewed();
            Assert.All(v.Table("Images").Rows.Cast<DataRow>(), r => Assert.True((bool)r["Reviewed"]));
            Assert.DoesNotContain("not reviewed", v.Label);
        }

        [Fact]
        public void MissingImageFile_IsMarked_AndItsRowIsNotSaved()
        {
            var (patient, type, ids) = Seed(1);
            // With the only file deleted, none of the five extensions RefreshDisplay tries exists.
            File.Delete(Path.Combine(Images, ids[0] + ".png"));
            var v = new Viewer();
            v.ShowImage(patient, type);
            Assert.True(v.Get<bool>("_imageMissing"));
            v.ChangeReviewedState();
            // The database still holds Reviewed false.
            Assert.False((bool)Scalar("SELECT Reviewed FROM Images WHERE ImageID = @p0", ids[0]));
        }

        [Fact]
        public void SaveChanges_ThatTheDatabaseRejects_Throws()
        {
            var (patient, type, ids) = Seed(1);
            var v = new Viewer();
            v.ShowImage(patient, type);
            // The stored row changes after it was loaded, so it no longer matches the viewer's
            // copy; the test expects DBConcurrencyException to reach the caller rather than be
            // reported.
            Scalar("UPDATE Images SET Rotation = 90 WHERE ImageID = @p0", ids[0]);
            Assert.Throws<DBConcurrencyException>(() => v.ChangeReviewedState());
        }

        [Fact]
        public void EditImage_PassesThePathWithSpacesAsOneArgument()
        {
            var (patient, type, ids) = Seed(1);
            // The folder and file names contain spaces. The script writes its first argument to a
            // file beside itself, so a path split at the spaces would leave only part of it.
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + " a b"), editor = Path.Combine(dir, "edit.sh"), image = Path.Combine(dir, "x y.png");
            Directory.CreateDirectory(dir);
            File.Copy(Path.Combine(Images, ids[0] + ".png"), image);
            File.WriteAllText(editor, "#!/bin/sh\nprintf %s \"$1\" > \"$0.out\"\n");
            // The single quotes keep the spaced path whole for chmod, which makes the script
            // executable.
            System.Diagnostics.Process.Start("chmod", "+x '" + editor + "'").WaitForExit();
            var v = new Viewer();
            v.ShowImage(patient, type);
            // The editor path and the image file are set straight into private state, so EditImage
            // runs the script on the copied image.
            v.Get<DataSet>("dsLocal").Tables["ImageEditing"].Rows[0][0] = editor;
            typeof(ClinicalImageViewer).GetField("ImageFilename", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(v, image);
            v.EditImage();
            Assert.Equal(image, File.ReadAllText(editor + ".out"));
            Directory.Delete(dir, true);
        }

        [Fact]
        public void DeleteAllPoints_AndBuildMeasurementsTable_WorkOnTheCurrentImage()
        {
            var (patient, type, ids) = Seed(2);
            Guid value = Guid.NewGuid();
            // One calculated-value type; the two images get values 31 and 42.5 and two
            // registration points each, at (5, 5) and (5, 25).
            Scalar("INSERT INTO ImageTypeCalculatedValues (ImageTypeCalculatedValueID, ImageTypeID, Name, SDPlus, SDMinus, Optimal, Units) VALUES (@p0, @p1, 'Angle', 2, 2, 40, 'deg')", value, type);
            foreach (var (id, n) in new[] { (ids[0], 31.0), (ids[1], 42.5) })
            {
                Scalar("INSERT INTO ImageCalculatedValues (ImageCalculatedValueID, ImageID, ImageTypeCalculatedValueID, Name, [Value], Available) VALUES (@p0, @p1, @p2, 'Angle', @p3, 1)", Guid.NewGuid(), id, value, n);
                for (int o = 0; o < 2; o++)
                    Scalar("INSERT INTO ImageRegistrationPoints (ImageRegistrationPointID, ImageID, ImageTypeID, Ordinal, Name, x, y, Registered) VALUES (@p0, @p1, @p2, @p3, 'P', 5, @p4, 1)", Guid.NewGuid(), id, type, o, 5 + 20 * o);
            }
            var v = new Viewer();
            v.ShowImage(patient, type);
            // The last image is current, so measurements holds only its 42.5, and the table holds
            // only its two points.
            Assert.Equal(new[] { 42.5 }, v.Get<DataTable>("measurements").Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["Value"])));
            Assert.Equal(2, v.Table("ImageRegistrationPoints").Rows.Count);
            v.Get<ToolStripMenuItem>("mnuShowMeasurements").Checked = true;
            v.Click("btnFirst_Click");
            Assert.Equal(new[] { 31.0 }, v.Get<DataTable>("measurements").Rows.Cast<DataRow>().Select(r => Convert.ToDouble(r["Value"])));

            // Deleting the first image's points must also remove its calculated value and leave
            // the second image's 2 points and 1 value.
            v.Call("DeleteAllPoints", ids[0]);
            Assert.Equal("0 0 2 1", string.Join(" ", new[] { ("ImageRegistrationPoints", ids[0]), ("ImageCalculatedValues", ids[0]), ("ImageRegistrationPoints", ids[1]), ("ImageCalculatedValues", ids[1]) }
                .Select(t => Scalar($"SELECT COUNT(*) FROM {t.Item1} WHERE ImageID = @p0", t.Item2))));
        }

        [Fact]
        public void SaveRenderedImage_WritesAJpegOfAnOffScreenControl()
        {
            // A 60 x 40 image turned a quarter; RotatedSize gives 40 x 60.
            var (_, _, ids) = Seed(1, 60, 40);
            Scalar("UPDATE Images SET Rotation = 90 WHERE ImageID = @p0", ids[0]);
            string path = Path.Combine(Path.GetTempPath(), ids[0] + ".jpg");
            using (var v = new Viewer())
            {
                v.ShowImage(ids[0], true);
                v.SaveRenderedImage(path, true);
                using (var jpeg = Image.FromStream(new MemoryStream(File.ReadAllBytes(path))))
                {
                    Assert.Equal(ImageFormat.Jpeg.Guid, jpeg.RawFormat.Guid);
                    Assert.Equal(new Size(40, 60), jpeg.Size); // turned a quarter
                }
                // On-screen mode writes the control's own size, 480 x 640.
                v.SaveRenderedImage(path, false);
                using (var jpeg = Image.FromStream(new MemoryStream(File.ReadAllBytes(path))))
                    Assert.Equal(v.Size, jpeg.Size);
            }
            File.Delete(path);
        }

        [Theory]
        [InlineData(40, PixelFormat.Format24bppRgb)]
        [InlineData(41, PixelFormat.Format24bppRgb)]  // rows of 123 bytes, padded to 124
        [InlineData(40, PixelFormat.Format32bppArgb)]
        public void RegionOfInterest_StretchesTheRegionsBrightnessOverTheImage(int w, PixelFormat format)
        {
            // At width 41, 24-bit rows need padding, and 32-bit uses four bytes a pixel; checking
            // the last column in every row catches a wrong stride or bytes-per-pixel count.
            var bm = new Bitmap(w, 40, format);
            for (int x = 0; x < w; x++)
                for (int y = 0; y < 40; y++) bm.SetPixel(x, y, Color.FromArgb(100 + x, 100 + x, 100 + x));
            new Imaging.RegionOfInterest(new Point(10, 10), new Point(20, 10), new Point(20, 20), new Point(10, 20)).ApplyContrastToImageUsingROI(ref bm, Guid.Empty);
            // The region, columns 10 to 20, spans values 110 to 120.
            Assert.InRange(bm.GetPixel(10, 15).R, 0, 13);     // 110 and below: black
            Assert.InRange(bm.GetPixel(20, 15).R, 242, 255);  // 120 and above: white
            // 100 lies below the region's darkest value, so it becomes black.
            Assert.Equal(0, bm.GetPixel(0, 0).R);
            Assert.InRange(bm.GetPixel(15, 30).R, 100, 140);  // the middle stays grey
            // The last column, 139 or 140, lies above the region's brightest value, so every row
            // must be white there.
            for (int y = 0; y < 40; y++)
                Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb(), bm.GetPixel(w - 1, y).ToArgb());
        }

        [Fact]
        public void RegionOfInterest_ThatFails_LeavesTheBitmapUnlocked()
        {
            var bm = new Bitmap(40, 40, PixelFormat.Format8bppIndexed);  // one byte a pixel: the last pixel's green and red lie past the end
            new Imaging.RegionOfInterest(new Point(10, 10), new Point(39, 10), new Point(39, 39), new Point(10, 39)).ApplyContrastToImageUsingROI(ref bm, Guid.Empty);
            // LockBits fails on a bitmap that is still locked, so this passes only if the call
            // above released its lock, and that call must not throw.
            bm.UnlockBits(bm.LockBits(new Rectangle(0, 0, 40, 40), ImageLockMode.ReadOnly, bm.PixelFormat));
        }
    }
}
