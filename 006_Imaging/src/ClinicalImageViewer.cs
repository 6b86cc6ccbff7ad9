/*
 * Handles one clinical image and its stored adjustments for the image viewer control. drImage is
 * the current image row, and the ds DataSet holds its contrast, brightness, ROI contrast,
 * registration point and measurement tables. The DataViews over those tables are searched by
 * ImageID. Most handlers change a flag or a row, then call UpdateContextMenu, RefreshDisplay or
 * Invalidate so the screen and menu follow the new state. MouseAction records which drag mode is
 * active. The bm and originalBm bitmaps are released before an outside editor runs on the image
 * file and reloaded after it exits.
 */
using System.Diagnostics;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Data;
using System.Drawing.Imaging;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;
using System;
using QRCoder;
using System.Drawing.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ErrorReporter;
using DAL;

namespace Imaging
{
	/// <summary>
	/// UserControl to review clinical images.
	/// </summary>
	public partial class ClinicalImageViewer : UserControl
	{

		#region "Messages"
		public delegate void ImageChangedEventHandler(int position);
		#endregion

		#region "Enums"
		public enum MouseActions
		{
			Contrasting,
			Panning,
			ROIContrast
		}
		#endregion

		/// <summary>
		/// NotObject flips the stored Reviewed value. SaveChanges runs even when drImage is null,
		/// and the menu is then updated and the control repainted so both show the new state.
		/// </summary>
		public void ChangeReviewedState()
		{
			if (drImage != null)
				drImage["Reviewed"] = Operators.NotObject(drImage["Reviewed"]);
			SaveChanges();
			UpdateContextMenu();
			Invalidate();
		}

        private void AdjustLabel_Click(object sender, EventArgs e)
        {
            // Passing nulls is enough because the menu handler is called directly, so clicking the
            // label acts the same as the menu item.
            mnuDisplayWhenAdjust_Click(null, null);
        }

		private void OptimalButton_Click(object sender, EventArgs e)
		{
			// The flag is only read when painting, so Invalidate is what makes the line appear or
			// vanish, and UpdateContextMenu keeps the matching menu check in step.
			m_ShowOptimalLine = !m_ShowOptimalLine;
			UpdateContextMenu();
			Invalidate();
		}

		private void PatientButton_Click(object sender, EventArgs e)
		{
			m_ShowActualLine = !m_ShowActualLine;
			UpdateContextMenu();
			Invalidate();
		}

		private void imageViewer_ImageChanged(int position)
		{
			// The measurements table is rebuilt only while it is shown, which spares the work on
			// every image change otherwise.
			if (mnuShowMeasurements.Checked)
				BuildMeasurementsTable();
		}

		private void mnuEdit_Click(object sender, EventArgs e)
		{
			EditImage();
		}

		public void EditImage()
		{
			// Rows[0] needs the ImageEditing table to hold at least one row. The stored path is
			// checked on disk before anything is released.
			string Editor = Conversions.ToString(dsLocal.Tables["ImageEditing"].Rows[0]["ImageEditingProgram"]);
			if (!System.IO.File.Exists(Editor))
				Interaction.MsgBox("Unable to edit document. Default Image Editing Program missing at '" + Editor + "'\r\nPlease check Settings > Clinical > Image Capture > 'Image Editing'", MsgBoxStyle.OkOnly);
            else
            {
                
                Process ImageEdit = new Process();

                // Close resources.
                if (this.bm != null)
                    this.bm.Dispose();
                // A Bitmap made from a file holds that file open, so both bitmaps are disposed and
                // nulled here to let the editor write to it. Refresh then repaints without them.
                if (this.originalBm != null)
                    this.originalBm.Dispose();
                this.bm = null;
                this.originalBm = null;

                this.Refresh();

				ImageEdit.StartInfo.FileName = Editor;
				// Quoting the path keeps a filename with spaces as one argument.
				ImageEdit.StartInfo.Arguments = "\"" + ImageFilename + "\"";
				ImageEdit.StartInfo.Verb = "Open";
				ImageEdit.Start();
				// Polling every 100 ms blocks the UI thread until the editor closes. Only then is
				// the file reloaded, so the edits are picked up.
				while (!ImageEdit.HasExited)
					System.Threading.Thread.Sleep(100);
				ImageEdit.Dispose();

				bm = new Bitmap(ImageFilename);
				// originalBm and bm now point at the same Bitmap object.
				originalBm = bm;
                RefreshDisplay();
            }
		}

		private void mnu_ResetROIContrast_Click(object sender, EventArgs e)
		{
			try {
				if (drImage != null)
				{
					// Find searches the view's sort key and gives -1 when this image has no ROI
					// contrast row, in which case nothing is deleted or redrawn.
					int Index = vueImageContrasting.Find(drImage["ImageID"]);
					if (Index > -1)
					{
						vueImageContrasting[Index].Delete();

						// The Update call sends the row deletion to the database right away.
						// Without it the removal would exist only in ds.
						daImageContrasting.Update(ds, "ImageContrasting");
						RefreshDisplay();
					}
				}
			}
			catch (Exception ex) {
				ErrorSender.SendError("ClinicalImageViewer - mnu_ResetROIContrast_Click", ex);
			}
		}

		#region "Draw Path"

		private void DoDrawPath(Graphics g, Pen MyPen, GraphicsPath Path)
		{
			try {
				g.DrawPath(MyPen, Path);
			}
			catch (OutOfMemoryException ex) {
				// Out of memory. Something's wrong with the image.
				DeleteAllPoints(getCurrentImage());
				string strText = "Line drawing corrupt\r\nRe-analyse";
				Font f = new Font("Verdana", 12);
				float x = 100;
				float y = 100;
				g.DrawString(strText, f, Brushes.Red, x, y);
			}
			catch (Exception ex) {
				ErrorSender.SendError("ClinicalImageViewer - DoDrawPath()", ex);
			}
		}
		#endregion

		#region FLOW

		private void DeleteAllPoints(System.Guid LocalImageID)
		{
			// Both deletes use the same ImageID parameter and run on one open connection. If
			// either fails, the connection is closed and a message is shown. The local tables
			// below are cleared and refilled either way.
			System.Data.SqlClient.SqlCommand Command = new System.Data.SqlClient.SqlCommand("DELETE FROM ImageRegistrationPoints WHERE ImageID=@ImageID", conSLDB);
			Command.Parameters.AddWithValue("@ImageID", LocalImageID);
			System.Data.SqlClient.SqlCommand Command2 = new System.Data.SqlClient.SqlCommand("DELETE FROM ImageCalculatedValues WHERE ImageID=@ImageID", conSLDB);
			Command2.Parameters.AddWithValue("@ImageID", LocalImageID);

			try {
				conSLDB.Open();
				Command.ExecuteNonQuery();
				Command2.ExecuteNonQuery();
				conSLDB.Close();
			}
			catch (Exception ex) {
				conSLDB.Close();
				Interaction.MsgBox("Error deleting points: " + ex.Message, MsgBoxStyle.OkOnly);
			}

			// Remove from DataSet any remaining row
			ds.Tables["ImageRegistrationPoints"].Clear();
			// The tables are cleared before Fill so rows deleted in the database do not linger,
			// because Fill would otherwise merge onto the old rows.
			ds.Tables["Measurements"].Clear();

			// Refresh the screen
			daImageRegistrationPoints.Fill(ds, "ImageRegistrationPoints");
			daMeasurement.Fill(ds, "Measurements");

			RefreshDisplay();
		}

		#endregion

		#region "Control with Thumbnails"

		private void trkbarContrast_Scroll(object sender, EventArgs e)
		{
			// Scrolling only switches the mode and repaints. The bar values themselves are stored
			// by the ValueChanged handlers.
			MouseAction = MouseActions.Contrasting;
			Invalidate();
		}

		private void trkbarBrightness_Scroll(object sender, EventArgs e)
		{
			MouseAction = MouseActions.Contrasting;
			Invalidate();
		}

		private void btnContrastBrightness_Click(object sender, EventArgs e)
		{
			MouseAction = MouseActions.Contrasting;
			ChangeCursor();
			ShowContrastBars(true);
		}

		private void btnROIContrast_Click(object sender, EventArgs e)
		{
			MouseAction = MouseActions.ROIContrast;
			ChangeCursor();
			ShowContrastBars(false);
		}

		private void btnPan_Click(object sender, EventArgs e)
		{
			MouseAction = MouseActions.Panning;
			ChangeCursor();
			ShowContrastBars(false);
		}

		private void trkbarBrightness_ValueChanged(object sender, EventArgs e)
		{
			// drImage must be set here. If the image has no contrast/brightness row yet, one is
			// added holding both current bar values, so the other value is not lost.
			int Index = vueImageContrastBrightness.Find(drImage["ImageID"]);
			if (Index > -1)
				vueImageContrastBrightness[Index]["Brightness"] = trkbarBrightness.Value;
			else {
				DataRow newContrastBrightness = ds.Tables["ImageContrastBrightness"].NewRow();
				newContrastBrightness["ImageID"] = drImage["ImageID"];
				newContrastBrightness["Contrast"] = trkbarContrast.Value;
				newContrastBrightness["Brightness"] = trkbarBrightness.Value;
				ds.Tables["ImageContrastBrightness"].Rows.Add(newContrastBrightness);
			}
		}

		private void trkbarContrast_ValueChanged(object sender, EventArgs e)
		{
			int Index = vueImageContrastBrightness.Find(drImage["ImageID"]);
			if (Index > -1)
				vueImageContrastBrightness[Index]["Contrast"] = trkbarContrast.Value;
			else {
				DataRow newContrastBrightness = ds.Tables["ImageContrastBrightness"].NewRow();
				newContrastBrightness["ImageID"] = drImage["ImageID"];
				newContrastBrightness["Contrast"] = trkbarContrast.Value;
				newContrastBrightness["Brightness"] = trkbarBrightness.Value;
				ds.Tables["ImageContrastBrightness"].Rows.Add(newContrastBrightness);
			}
		}

		private void mnu_ResetContrastBrightness_Click(object sender, EventArgs e)
		{
			ResetContrastBrightness();
		}

		private void ResetContrastBrightness()
		{
			try {
				if (drImage != null)
				{
					// Both values go back to 0 only when a row already exists. The change is made
					// in ds only, with no adapter Update call.
					int Index = vueImageContrastBrightness.Find(drImage["ImageID"]);
					if (Index > -1)
					{
						vueImageContrastBrightness[Index]["Brightness"] = 0;
						vueImageContrastBrightness[Index]["Contrast"] = 0;

						RefreshDisplay();
					}
				}
			}
			catch (Exception ex) {
				ErrorSender.SendError("ClinicalImageViewer - mnu_ResetContrastBrightness_Click", ex);
			}
		}

		private void btnContrastBrightness_MouseHover(object sender, EventArgs e)
		{
			// Over a button the cursor returns to the default arrow, because the mode cursor from
			// ChangeCursor is meant for the image area.
			Cursor = Cursors.Default;
		}

		private void btnROIContrast_MouseHover(object sender, EventArgs e)
		{
			Cursor = Cursors.Default;
		}

		private void btnPan_MouseHover(object sender, EventArgs e)
		{
			Cursor = Cursors.Default;
		}

		private void ClinicalImageViewer_MouseEnter(object sender, EventArgs e)
		{
			ChangeCursor();
		}

		private void tmrCursor_Tick(object sender, EventArgs e)
		{
			// Each tick switches between the two split cursors, and blnCursorSwitch records which
			// one comes next.
			if (blnCursorSwitch)
			{
				Cursor = Cursors.VSplit;
				blnCursorSwitch = false;
			}
            else
            {
				Cursor = Cursors.HSplit;
				blnCursorSwitch = true;
			}
		}

		#endregion

		#region "Controls"
        /// <summary>
        /// These hover handlers restore the default cursor over each navigation and toggle control,
        /// for the same reason as the mode buttons.
        /// </summary>
        private void AdjustLabel_MouseHover(object sender, EventArgs e)
        {
            this.Cursor = Cursors.Default;
        }

        private void OptimalButton_MouseHover(object sender, EventArgs e)
        {
            this.Cursor = Cursors.Default;
        }

        private void PatientButton_MouseHover(object sender, EventArgs e)
        {
            this.Cursor = Cursors.Default;
        }

        private void btnFirst_MouseHover(object sender, EventArgs e)
        {
            this.Cursor = Cursors.Default;
        }

        private void btnPrevious_MouseHover(object sender, EventArgs e)
        {
            this.Cursor = Cursors.Default;
        }

        private void lblImageInfo_MouseHover(object sender, EventArgs e)
        {
            this.Cursor = Cursors.Default;
        }

        private void btnNext_MouseHover(object sender, EventArgs e)
        {
            this.Cursor = Cursors.Default;
        }

        private void btnLast_MouseHover(object sender, EventArgs e)
        {
            this.Cursor = Cursors.Default;
        }
        #endregion

    }
}
