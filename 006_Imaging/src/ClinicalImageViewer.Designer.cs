using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Imaging
{
    public partial class ClinicalImageViewer : System.Windows.Forms.UserControl
    {

        ClinicalImageViewer imageViewer
        {
            get
            {
                return _imageViewer;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                ClinicalImageViewer.ImageChangedEventHandler handler = this.imageViewer_ImageChanged;
                if (_imageViewer != null)
                    _imageViewer.ImageChanged -= handler;
                _imageViewer = value;
                if (_imageViewer != null)
                    _imageViewer.ImageChanged += handler;
            }
        }

        public event ClinicalImageViewer.ImageChangedEventHandler ImageChanged;

        private void ClinicalImageViewer_Invalidated(object sender, System.Windows.Forms.InvalidateEventArgs e)
        {
            ChangeCursor();
        }

        private void ClinicalImageViewer_Load(object sender, System.EventArgs e)
        {
            mouser.Visible = debugging;
            initialOnly = false;
            exceptInitial = false;
            PositionAndSizeObjects();
            ChangeCursor();
        }

        public virtual string SQLConnectionString
        {
            get
            {
                return m_SQLConnectionString;
            }

            set
            {
                m_SQLConnectionString = value;
                conSLDB = new System.Data.SqlClient.SqlConnection(m_SQLConnectionString);
                ErrorSender = new ErrorReporter.ErrorReporter("ClinicalImageViewer", "");
            }
        }

        public virtual System.Guid PatientID
        {
            get
            {
                return m_PatientID;
            }

            set
            {
                m_PatientID = value;
            }
        }

        public virtual System.Guid ImageTypeID
        {
            get
            {
                return m_ImageTypeID;
            }

            set
            {
                m_ImageTypeID = value;
            }
        }

        public virtual bool AdjustFlag
        {
            get
            {
                return m_adjustFlag;
            }

            set
            {
                m_adjustFlag = value;
            }
        }

        public System.Guid getCurrentImage()
        {
            System.Windows.Forms.CurrencyManager _Currency = (System.Windows.Forms.CurrencyManager)this.BindingContext[ds.Tables["Images"]];
            if (_Currency.Count > 0)
            {
                return (System.Guid)(ds.Tables["Images"].Rows[_Currency.Position]["ImageID"]);
            }
            else
            {
                return System.Guid.Empty;
            }
        }

        public void Finished()
        {
            ds.RejectChanges();
            ShowImage(m_PatientID, m_ImageTypeID, true, true);
        }

        public void RefreshViewer(bool _blnShowToolButtons = true)
        {
            SaveChanges();
            ds.RejectChanges();
            ShowImage(m_PatientID, m_ImageTypeID, true, _blnShowToolButtons);
        }

        public void SaveChanges()
        {
            if (drImage is null || _imageMissing)
                return;
            try
            {
                daImages.Update(ds.Tables["Images"]);
                if (!(ds.Tables["ImageContrasting"] is null))
                    daImageContrasting.Update(ds.Tables["ImageContrasting"]);
                SaveContrastBrightness();
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void SaveContrastBrightness()
        {
            if (!(ds.Tables["ImageContrastBrightness"] is null))
            {
                foreach (System.Data.DataRow r in ds.Tables["ImageContrastBrightness"].Select())
                {
                    if ((int)r["Contrast"] == 0 & (int)r["Brightness"] == 0)
                        r.Delete();
                }
                daImageContrastBrightness.Update(ds.Tables["ImageContrastBrightness"]);
            }
        }

        public void ResetZoom()
        {
            if (drImage is not null && bm is not null)
            {
                drImage["X0"] = 0;
                drImage["Y0"] = 0;
                drImage["Zoom"] = Math.Min(1.0d / bm.Width, 1.0d / bm.Height);
            }
        }

        public void ResetFlip()
        {
            if (drImage is not null)
            {
                drImage["FlipX"] = 1;
                drImage["FlipY"] = 1;
            }
        }

        public void reviewed()
        {
            ds.RejectChanges();
            try
            {
                if (ds.Tables["Images"] is not null)
                {
                    foreach (System.Data.DataRow r in ds.Tables["Images"].Rows)
                    {
                        if (r is not null)
                        {
                            if (Operators.ConditionalCompareObjectEqual(r["Reviewed"], false, false))
                                r["Reviewed"] = true;
                            this.SetLabel();
                        }
                    }
                }
                ds.AcceptChanges();
            }
            catch (Exception ex)
            {
                ErrorSender.SendError("ClinicalImageViewer - Reviewed()", ex, null);
            }
        }

        public void ShowImage(System.Guid PatientID, System.Guid ImageTypeID, bool ForceRefresh = false, bool _blnShowToolButtons = true)
        {
            try
            {
                blnShowToolButtons = _blnShowToolButtons;
                // A view limited to some of the images (one, the initial, the others, the first few) is changed too.
                bool _ImageChanged = !(m_PatientID.Equals(PatientID) & m_ImageTypeID.Equals(ImageTypeID)) | exceptInitial | initialOnly | remaining | !oneImageID.Equals(System.Guid.Empty);
                exceptInitial = false;
                initialOnly = false;
                remaining = false;
                oneImageID = System.Guid.Empty;
                m_PatientID = PatientID;
                m_ImageTypeID = ImageTypeID;
                if (!string.IsNullOrEmpty(SQLConnectionString))
                {
                    if (_ImageChanged | ForceRefresh)
                    {
                        if (ds.Tables["Images"] is not null)
                            ds.Tables["Images"].Clear();
                        if (ds.Tables["PatientsDisplayImageTypes"] is not null)
                            ds.Tables["PatientsDisplayImageTypes"].Clear();
                        if (m_ImageTypeID.Equals(System.Guid.Empty))
                            RefreshDisplay();
                        else
                        {
                            GetData();
                            daImages.Fill(ds, "Images");
                            SetImageName();
                            daPatientsDisplayImageTypes.Fill(ds, "PatientsDisplayImageTypes");
                            SetMenuEditEnabledState();
                            GotoLastImage();
                            GetImageRegistrationPoints(ForceRefresh);
                            BuildMeasurementsTable();
                            if (ds.Tables["Images"].Rows.Count == 0)
                            {
                                noTypeError.Left = (int)Math.Round(this.Width / 2.0d - noTypeError.Width / 2.0d);
                                noTypeError.Visible = true;
                            }
                            else
                            {
                                noTypeError.Visible = false;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorSender.SendError("ClinicalImageViewer - ShowImage", ex, null);
            }
        }

        public void ShowImage(System.Guid PatientID, System.Guid ImageTypeID, System.Guid ImageID, int dummyvalue, bool _blnShowToolButtons = true)
        {
            int CurrPos;
            System.Windows.Forms.CurrencyManager _Currency;
            blnShowToolButtons = _blnShowToolButtons;
            exceptInitial = false;
            initialOnly = false;
            remaining = false;
            oneImageID = System.Guid.Empty;
            m_PatientID = PatientID;
            m_ImageTypeID = ImageTypeID;
            m_ImageID = ImageID;
            if (!string.IsNullOrEmpty(SQLConnectionString))
            {
                GetData();
                daImages.Fill(ds, "Images");
                SetImageName();
                daPatientsDisplayImageTypes.Fill(ds, "PatientsDisplayImageTypes");
                SetMenuEditEnabledState();
                GotoLastImage();
                CurrPos = 0;
                _Currency = (System.Windows.Forms.CurrencyManager)this.BindingContext[ds.Tables["Images"]];
                foreach (System.Data.DataRow _dr in ds.Tables["Images"].Rows)
                {
                    if (object.Equals(_dr["ImageID"], ImageID))
                    {
                        _Currency.Position = CurrPos;
                        break;
                    }

                    CurrPos = checked(CurrPos + 1);
                }

                if (ds.Tables["Images"].Rows.Count == 0)
                {
                    noTypeError.Left = (int)Math.Round(this.Width / 2.0d - noTypeError.Width / 2.0d);
                    noTypeError.Visible = true;
                }
                else
                {
                    RefreshDisplay();
                    this.ImageChanged?.Invoke(ImagePosition);
                }
            }
        }

        public void ShowImage(System.Guid ImageID, bool _blnShowToolButtons = true)
        {
            blnShowToolButtons = _blnShowToolButtons;
            exceptInitial = false;
            initialOnly = false;
            remaining = false;
            oneImageID = ImageID;
            if (!string.IsNullOrEmpty(SQLConnectionString))
            {
                GetData();
                daImages.Fill(ds, "Images");
                SetImageName();
                daPatientsDisplayImageTypes.Fill(ds, "PatientsDisplayImageTypes");
                SetMenuEditEnabledState();
                GotoLastImage();
                this.Refresh();
            }
        }

        public void ShowImage(System.Guid ImageID, int dummy, bool _blnShowToolButtons = true)
        {
            blnShowToolButtons = _blnShowToolButtons;
            exceptInitial = false;
            initialOnly = false;
            remaining = false;
            oneImageID = ImageID;
            if (!string.IsNullOrEmpty(SQLConnectionString))
            {
                GetData();
                daImages.Fill(ds, "Images");
                SetImageName();
                daPatientsDisplayImageTypes.Fill(ds, "PatientsDisplayImageTypes");
                SetMenuEditEnabledState();
                RefreshDisplay();
                this.Refresh();
            }
        }

        public void ShowImage(System.Guid ImageID, System.Guid PatientID, System.Guid ImageTypeID, bool _blnShowToolButtons = true)
        {
            blnShowToolButtons = _blnShowToolButtons;
            exceptInitial = false;
            initialOnly = false;
            remaining = false;
            oneImageID = ImageID;
            m_PatientID = PatientID;
            m_ImageTypeID = ImageTypeID;
            m_ImageID = ImageID;
            if (!string.IsNullOrEmpty(SQLConnectionString))
            {
                GetData();
                daImages.Fill(ds, "Images");
                SetImageName();
                daPatientsDisplayImageTypes.Fill(ds, "PatientsDisplayImageTypes");
                SetMenuEditEnabledState();
                GotoLastImage();
                RefreshDisplay();
            }
        }

        public void ShowImageRemainingImages(System.Guid PatientID, System.Guid ImageTypeID, int numberofremainingimages, bool _blnShowToolButtons = true)
        {
            blnShowToolButtons = _blnShowToolButtons;
            exceptInitial = false;
            initialOnly = false;
            remaining = true;
            oneImageID = System.Guid.Empty;
            remainingimagecount = numberofremainingimages;
            m_PatientID = PatientID;
            m_ImageTypeID = ImageTypeID;
            if (!string.IsNullOrEmpty(SQLConnectionString))
            {
                GetData();
                daImages.Fill(ds, "Images");
                SetImageName();
                daPatientsDisplayImageTypes.Fill(ds, "PatientsDisplayImageTypes");
                SetMenuEditEnabledState();
                GotoLastImage();
                if (ds.Tables["Images"].Rows.Count == 0)
                {
                    noTypeError.Left = (int)Math.Round(this.Width / 2.0d - noTypeError.Width / 2.0d);
                    noTypeError.Visible = true;
                }
                else
                {
                    RefreshDisplay();
                }
            }
        }

        public void ShowImageInitialOnly(System.Guid PatientID, System.Guid ImageTypeID, bool _blnShowToolButtons = true)
        {
            blnShowToolButtons = _blnShowToolButtons;
            PositionAndSizeObjects();
            initialOnly = true;
            exceptInitial = false;
            remaining = false;
            oneImageID = System.Guid.Empty;
            m_PatientID = PatientID;
            m_ImageTypeID = ImageTypeID;
            ds.Dispose();
            ds = new System.Data.DataSet();
            if (!string.IsNullOrEmpty(SQLConnectionString))
            {
                GetData();
                daImages.Fill(ds, "Images");
                SetImageName();
                daPatientsDisplayImageTypes.Fill(ds, "PatientsDisplayImageTypes");
                SetMenuEditEnabledState();
                if (ds.Tables["Images"].Rows.Count == 0)
                {
                    noTypeError.Left = (int)Math.Round(this.Width / 2.0d - noTypeError.Width / 2.0d);
                    noTypeError.Visible = true;
                }
                else
                {
                    RefreshDisplay();
                }
            }
        }

        public void ShowImageExceptInitial(System.Guid PatientID, System.Guid ImageTypeID, bool _blnShowToolButtons = true)
        {
            blnShowToolButtons = _blnShowToolButtons;
            PositionAndSizeObjects();
            exceptInitial = true;
            initialOnly = false;
            remaining = false;
            oneImageID = System.Guid.Empty;
            m_PatientID = PatientID;
            m_ImageTypeID = ImageTypeID;
            ds.Dispose();
            ds = new System.Data.DataSet();
            if (!string.IsNullOrEmpty(SQLConnectionString))
            {
                GetData();
                daImages.Fill(ds, "Images");
                SetImageName();
                daPatientsDisplayImageTypes.Fill(ds, "PatientsDisplayImageTypes");
                SetMenuEditEnabledState();
                GotoLastImage();
                if (ds.Tables["Images"].Rows.Count == 0)
                {
                    noSubsequent.Left = (int)Math.Round(this.Width / 2.0d - noSubsequent.Width / 2.0d);
                    noSubsequent.Visible = true;
                }
                else
                {
                    RefreshDisplay();
                }
            }
        }

        private void GetDataInitial()
        {
            if (ds.Tables["ImageTypes"] is null)
            {
                daImageTypes = new System.Data.SqlClient.SqlDataAdapter("SELECT ImageTypeID, Name FROM ImageTypes", conSLDB);
                daImageTypes.Fill(ds, "ImageTypes");
            }

            if (ds.Tables["SystemSettings"] is null)
            {
                daSystemSettings = new System.Data.SqlClient.SqlDataAdapter("SELECT DataStoragePath FROM SystemSettings", conSLDB);
                daSystemSettings.Fill(ds, "SystemSettings");
                ImageDirectory = ds.Tables["SystemSettings"].Rows[0]["DataStoragePath"] + @"\Images\";
                DICOMDirectory = ds.Tables["SystemSettings"].Rows[0]["DataStoragePath"] + @"\DICOM\";
            }

            if (dsLocal.Tables["ImageEditing"] is null)
            {
                dsLocal.Tables.Add("ImageEditing").Columns.Add("ImageEditingProgram");
                dsLocal.Tables["ImageEditing"].Rows.Add(DAL.LocalSettings.GetWorkstationSettings().ImageEditingProgram ?? "");
                dsLocal.AcceptChanges();
            }
        }

        private void GetData()
        {
            try
            {
                GetDataInitial();
                // The images shown before go, whichever images this query picks.
                if (ds.Tables["Images"] is not null)
                    ds.Tables["Images"].Clear();
                if (oneImageID.Equals(System.Guid.Empty))
                {
                    daImages = new System.Data.SqlClient.SqlDataAdapter("SELECT ImageID, ImageTypeID, PatientID, [Date], Reviewed, Analysed, DICOMOriginal, Rotation, X0, Y0, Width, Height, Brightness, Contrast, DPI, Zoom, FlipX, FlipY, LiftUsed, LiftSide, CalibrationBar, CalibrationBarOrientation, Calibrated, Source FROM Images WHERE PatientID = @PatientID AND ImageTypeID = @ImageTypeID ORDER BY Date", conSLDB);
                    daImages.SelectCommand.Parameters.AddWithValue("@PatientID", m_PatientID);
                    daImages.SelectCommand.Parameters.AddWithValue("@ImageTypeID", m_ImageTypeID);
                }
                else
                {
                    daImages = new System.Data.SqlClient.SqlDataAdapter("SELECT ImageID, ImageTypeID, PatientID, [Date], Reviewed, Analysed, DICOMOriginal, Rotation, X0, Y0, Width, Height, Brightness, Contrast, DPI, Zoom, FlipX, FlipY, LiftUsed, LiftSide, CalibrationBar, CalibrationBarOrientation, Calibrated, Source FROM Images WHERE ImageID = @ImageID", conSLDB);
                    daImages.SelectCommand.Parameters.AddWithValue("@ImageID", oneImageID);
                    // The patient and image type come from the image's own row: the contrast, ROI and patient rows are read by them.
                    var own = new System.Data.DataTable();
                    daImages.Fill(own);
                    if (own.Rows.Count > 0)
                    {
                        m_PatientID = (System.Guid)own.Rows[0]["PatientID"];
                        m_ImageTypeID = (System.Guid)own.Rows[0]["ImageTypeID"];
                    }
                }

                if (initialOnly)
                {
                    var cmd = new System.Data.SqlClient.SqlCommand("SELECT ImageID FROM Images WHERE PatientID = @PatientID AND ImageTypeID = @ImageTypeID ORDER BY Date", conSLDB);
                    cmd.Parameters.AddWithValue("@PatientID", m_PatientID);
                    cmd.Parameters.AddWithValue("@ImageTypeID", m_ImageTypeID);
                    if (conSLDB.State == System.Data.ConnectionState.Closed)
                        conSLDB.Open();
                    object obj = cmd.ExecuteScalar();
                    System.Guid guid = ((obj is null) ? new System.Guid() : (System.Guid)obj);
                    if (conSLDB.State == System.Data.ConnectionState.Open)
                        conSLDB.Close();
                    m_ImageID = guid;
                    daImages = new System.Data.SqlClient.SqlDataAdapter("SELECT ImageID, ImageTypeID, PatientID, [Date], Reviewed, Analysed, DICOMOriginal, Rotation, X0, Y0, Width, Height, Brightness, Contrast, DPI, Zoom, FlipX, FlipY, LiftUsed, LiftSide, CalibrationBar, CalibrationBarOrientation, Calibrated, Source FROM Images WHERE PatientID = @PatientID AND ImageTypeID = @ImageTypeID AND ImageID = @ImageID ORDER BY Date", conSLDB);
                    daImages.SelectCommand.Parameters.AddWithValue("@PatientID", m_PatientID);
                    daImages.SelectCommand.Parameters.AddWithValue("@ImageTypeID", m_ImageTypeID);
                    daImages.SelectCommand.Parameters.AddWithValue("@ImageID", m_ImageID);
                }
                else if (exceptInitial)
                {
                    var aCmd = new System.Data.SqlClient.SqlCommand("SELECT ImageID FROM Images WHERE PatientID = @PatientID AND ImageTypeID = @ImageTypeID ORDER BY Date", conSLDB);
                    aCmd.Parameters.AddWithValue("@PatientID", m_PatientID);
                    aCmd.Parameters.AddWithValue("@ImageTypeID", m_ImageTypeID);
                    if (conSLDB.State == System.Data.ConnectionState.Closed)
                        conSLDB.Open();
                    object aObj = aCmd.ExecuteScalar();
                    System.Guid aGuid = ((aObj is null) ? new System.Guid() : (System.Guid)aObj);
                    if (conSLDB.State == System.Data.ConnectionState.Open)
                        conSLDB.Close();
                    m_ImageID = aGuid;
                    daImages = new System.Data.SqlClient.SqlDataAdapter("SELECT ImageID, ImageTypeID, PatientID, [Date], Reviewed, Analysed, DICOMOriginal, Rotation, X0, Y0, Width, Height, Brightness, Contrast, DPI, Zoom, FlipX, FlipY, LiftUsed, LiftSide, CalibrationBar, CalibrationBarOrientation, Calibrated, Source FROM Images WHERE PatientID = @PatientID AND ImageTypeID = @ImageTypeID AND NOT ImageID = @ImageID ORDER BY Date", conSLDB);
                    daImages.SelectCommand.Parameters.AddWithValue("@PatientID", m_PatientID);
                    daImages.SelectCommand.Parameters.AddWithValue("@ImageTypeID", m_ImageTypeID);
                    daImages.SelectCommand.Parameters.AddWithValue("@ImageID", m_ImageID);
                }

                if (remaining)
                {
                    daImages = new System.Data.SqlClient.SqlDataAdapter("SELECT TOP (@Count) ImageID, ImageTypeID, PatientID, [Date], Reviewed, Analysed, DICOMOriginal, Rotation, X0, Y0, Width, Height, Brightness, Contrast, DPI, Zoom, FlipX, FlipY, LiftUsed, LiftSide, CalibrationBar, CalibrationBarOrientation, Calibrated, Source FROM Images WHERE PatientID = @PatientID AND ImageTypeID = @ImageTypeID ORDER BY Date", conSLDB);
                    daImages.SelectCommand.Parameters.AddWithValue("@Count", remainingimagecount);
                    daImages.SelectCommand.Parameters.AddWithValue("@PatientID", m_PatientID);
                    daImages.SelectCommand.Parameters.AddWithValue("@ImageTypeID", m_ImageTypeID);
                }
                daImages.MissingSchemaAction = System.Data.MissingSchemaAction.AddWithKey;
                daImages.FillSchema(ds, System.Data.SchemaType.Source, "Images");
                System.Data.SqlClient.SqlCommandBuilder objComBuild = new System.Data.SqlClient.SqlCommandBuilder(daImages);
                float XYRatio = 0.75f;
                int YRange = checked((int)Math.Round(this.Height * XYRatio));
                xOffset = checked((int)Math.Round((this.Width - YRange) / 2.0d));
                System.Data.DataColumn objCol;
                if (!ds.Tables["Images"].Columns.Contains("Name"))
                {
                    objCol = new System.Data.DataColumn("Name", System.Type.GetType("System.String"));
                    ds.Tables["Images"].Columns.Add(objCol);
                }

                if (!ds.Tables["Images"].Columns.Contains("LocalZoom"))
                {
                    objCol = new System.Data.DataColumn("LocalZoom", System.Type.GetType("System.Single"), "Zoom * " + Conversions.ToString(this.Height));
                    ds.Tables["Images"].Columns.Add(objCol);
                }

                if (!ds.Tables["Images"].Columns.Contains("LocalX0"))
                {
                    objCol = new System.Data.DataColumn("LocalX0", System.Type.GetType("System.Single"), "X0 * " + Conversions.ToString(this.Height) + " + " + Conversions.ToString(xOffset));
                    ds.Tables["Images"].Columns.Add(objCol);
                }

                if (!ds.Tables["Images"].Columns.Contains("LocalY0"))
                {
                    objCol = new System.Data.DataColumn("LocalY0", System.Type.GetType("System.Single"), "Y0 * " + Conversions.ToString(this.Width));
                    ds.Tables["Images"].Columns.Add(objCol);
                }

                if (oneImageID.Equals(System.Guid.Empty))
                {
                    if (!(ds.Tables["Measurements"] is null))
                        ds.Tables["Measurements"].Clear();
                    daMeasurement = new System.Data.SqlClient.SqlDataAdapter("SELECT ImageTypeCalculatedValues.SDPlus, ImageTypeCalculatedValues.SDMinus, ImageTypeCalculatedValues.Optimal, ImageTypeCalculatedValues.Units, Images.ImageID AS Expr5, Images.ImageTypeID AS Expr6, Images.PatientID, Images.Date, Images.Reviewed, Images.Analysed, ImageCalculatedValues.Name, ImageCalculatedValues.Value, ImageCalculatedValues.Available FROM Images INNER JOIN ImageCalculatedValues ON Images.ImageID = ImageCalculatedValues.ImageID INNER JOIN ImageTypeCalculatedValues ON ImageCalculatedValues.ImageTypeCalculatedValueID = ImageTypeCalculatedValues.ImageTypeCalculatedValueID WHERE (Images.PatientID = @PatientID AND Images.ImageTypeID = @ImageTypeID) ORDER BY Images.PatientID, Images.ImageID", conSLDB);
                    daMeasurement.SelectCommand.Parameters.AddWithValue("@PatientID", m_PatientID);
                    daMeasurement.SelectCommand.Parameters.AddWithValue("@ImageTypeID", m_ImageTypeID);
                    daMeasurement.Fill(ds, "Measurements");
                    System.Data.SqlClient.SqlCommandBuilder objcb = new System.Data.SqlClient.SqlCommandBuilder(daMeasurement);
                    if (!(ds.Tables["ImageTypeCalculatedValues"] is null))
                        ds.Tables["ImageTypeCalculatedValues"].Clear();
                    daImageTypeCalculatedValues = new System.Data.SqlClient.SqlDataAdapter("SELECT ImageTypeCalculatedValueID, ImageTypeID, Name, SDPlus, SDMinus, Optimal, Units FROM ImageTypeCalculatedValues WHERE ImageTypeID = @ImageTypeID ORDER BY Name", conSLDB);
                    daImageTypeCalculatedValues.SelectCommand.Parameters.AddWithValue("@ImageTypeID", m_ImageTypeID);
                    daImageTypeCalculatedValues.Fill(ds, "ImageTypeCalculatedValues");
                    System.Data.SqlClient.SqlCommandBuilder objcb1 = new System.Data.SqlClient.SqlCommandBuilder(daImageTypeCalculatedValues);
                }

                daPatientsDisplayImageTypes = new System.Data.SqlClient.SqlDataAdapter("SELECT PatientsDisplayImageTypeID, PatientID, ImageTypeID FROM PatientsDisplayImageTypes WHERE PatientID = @PatientID", conSLDB);
                daPatientsDisplayImageTypes.SelectCommand.Parameters.AddWithValue("@PatientID", m_PatientID);
                daPatientsDisplayImageTypes.MissingSchemaAction = System.Data.MissingSchemaAction.AddWithKey;
                daPatientsDisplayImageTypes.Fill(ds, "PatientsDisplayImageTypes");
                System.Data.SqlClient.SqlCommandBuilder objCombuild = new System.Data.SqlClient.SqlCommandBuilder(daPatientsDisplayImageTypes);
                if (!(ds.Tables["Patients"] is null))
                    ds.Tables["Patients"].Clear();
                var adptr = new System.Data.SqlClient.SqlDataAdapter("Select LastName, KnownAs FROM Patients Where PatientID = @PatientID", conSLDB);
                adptr.SelectCommand.Parameters.AddWithValue("@PatientID", m_PatientID);
                adptr.Fill(ds, "Patients");
                GetROIContrasting();
                GetContrastBrightness();
            }
            catch (Exception ex)
            {
                try
                {
                    ErrorSender.SendError("ClinicalImageViewer - GetData", ex, new[] { String.Format("daImages.SelectCommand: {0}; daImages.DataSource: {1}", daImages.SelectCommand.CommandText, daImages.SelectCommand.Connection.DataSource), "Throwing exception" });
                }
                catch (Exception ex2)
                {
                    ErrorSender.SendError("ClinicalImageViewer - GetData2", ex2, null);
                }

                if (conSLDB.State == System.Data.ConnectionState.Open)
                    conSLDB.Close();
                throw;
            }
        }

        public void SetImageName()
        {
            System.Data.DataView objImageTypes = new System.Data.DataView(ds.Tables["ImageTypes"], "", "ImageTypeID", System.Data.DataViewRowState.CurrentRows);
            int i;
            foreach (System.Data.DataRow objDataRow in ds.Tables["Images"].Rows)
            {
                i = objImageTypes.Find(objDataRow["ImageTypeID"]);
                if (i > -1)
                    objDataRow["Name"] = objImageTypes[i]["Name"];
                else
                {
                    objDataRow["Name"] = string.Empty;
                }
            }
        }

        private void GetImageRegistrationPoints(bool ForceReload = false)
        {
            if (drImage is not null && drImage.RowState != System.Data.DataRowState.Detached && !(drImage.RowState == System.Data.DataRowState.Deleted))
            {
                if (ForceReload | !currentImageID.Equals(drImage["ImageID"].ToString().Trim()))
                {
                    currentImageID = drImage["ImageID"].ToString().Trim();
                    if (ds.Tables["ImageRegistrationPoints"] is not null)
                        ds.Tables["ImageRegistrationPoints"].Clear();
                    daImageRegistrationPoints = new System.Data.SqlClient.SqlDataAdapter("SELECT ImageRegistrationPointID, ImageID, ImageTypeID, Ordinal, Name, x, y, Registered FROM ImageRegistrationPoints WHERE ImageID = @ImageID ORDER BY Ordinal", conSLDB);
                    daImageRegistrationPoints.SelectCommand.Parameters.AddWithValue("@ImageID", drImage["ImageID"]);
                    daImageRegistrationPoints.Fill(ds, "ImageRegistrationPoints");
                }
            }
        }

        private void GetROIContrasting()
        {
            if (drImage is not null && drImage.RowState != System.Data.DataRowState.Detached && !(drImage.RowState == System.Data.DataRowState.Deleted))
            {
                if (ds.Tables["ImageContrasting"] is not null)
                    ds.Tables["ImageContrasting"].Clear();
                daImageContrasting = new System.Data.SqlClient.SqlDataAdapter("SELECT ImageContrastID,ImageID,ImageTypeID,StartX,StartY,EndX,ENDY FROM ImageContrasting WHERE ImageID IN (SELECT ImageID FROM Images WHERE PatientID = @PatientID AND ImageTypeID = @ImageTypeID)", conSLDB);
                daImageContrasting.SelectCommand.Parameters.AddWithValue("@PatientID", m_PatientID);
                daImageContrasting.SelectCommand.Parameters.AddWithValue("@ImageTypeID", m_ImageTypeID);
                daImageContrasting.Fill(ds, "ImageContrasting");
                System.Data.SqlClient.SqlCommandBuilder cb = new System.Data.SqlClient.SqlCommandBuilder(daImageContrasting);
            }
        }
    }
}
