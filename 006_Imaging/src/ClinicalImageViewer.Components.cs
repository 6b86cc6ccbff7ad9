/*
 * Holds the viewer's shared state and builds its interface. The constructor runs
 * InitializeComponent, which makes the track bars, buttons and labels through three small
 * factories, hooks each one to its handler, and adds them all to the control. The data sets,
 * adapters, views, current row, bitmaps and mouse fields declared here are shared by loading,
 * painting and mouse handling. Dispose frees the two bitmaps.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;

namespace Imaging
{
    // The child controls, InitializeComponent and the fields that ClinicalImageViewer.cs and
    // ClinicalImageViewer.Designer.cs use.
    public partial class ClinicalImageViewer
    {
        private System.ComponentModel.IContainer components;
        private TrackBar trkbarContrast, trkbarBrightness;
        private Button btnContrastBrightness, btnROIContrast, btnPan, btnFirst, btnPrevious, btnNext, btnLast, OptimalButton, PatientButton;
        private Label AdjustLabel, lblImageInfo, noTypeError, noSubsequent, mouser;
        private Timer tmrCursor;
        private ContextMenuStrip mnuContext;
        private ToolStripMenuItem mnuShowMeasurements, mnuEdit, mnu_ResetROIContrast, mnu_ResetContrastBrightness, mnuDisplayWhenAdjust;

        private ClinicalImageViewer _imageViewer;
        private DataSet ds = new DataSet(), dsLocal = new DataSet();
        private SqlConnection conSLDB;
        private SqlDataAdapter daImages, daImageContrasting, daImageContrastBrightness, daImageRegistrationPoints, daMeasurement,
            daImageTypeCalculatedValues, daPatientsDisplayImageTypes, daImageTypes, daSystemSettings;
        private DataView vueImageContrasting, vueImageContrastBrightness;
        private DataTable measurements;
        private DataRow drImage;
        /// <summary>
        /// originalBm is the decoded file and bm is a 24-bit copy of it that region contrast
        /// rewrites in place.
        /// </summary>
        private Bitmap bm, originalBm;
        private int ImagePosition, xOffset, remainingimagecount;
        private string ImageFilename, ImageDirectory, DICOMDirectory, currentImageID = "", m_SQLConnectionString = "";
        private Guid m_PatientID, m_ImageTypeID, m_ImageID, oneImageID;
        private bool m_adjustFlag, m_ShowOptimalLine, m_ShowActualLine, initialOnly, exceptInitial, remaining, blnShowToolButtons = true;
        private bool _imageMissing, blnCursorSwitch, debugging;
        private ErrorReporter.ErrorReporter ErrorSender;
        private MouseActions MouseAction = MouseActions.Panning;
        private Point mouseStart, mouseLast;
        private bool mouseDragging;

        public ClinicalImageViewer()
        {
            InitializeComponent();
            imageViewer = this;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                components?.Dispose();
                bm?.Dispose();
                // Without this check, a bitmap that both fields refer to would be disposed twice.
                if (originalBm != bm) originalBm?.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Layout is suspended while the controls are added, and the Resize handler re-runs
        /// PositionAndSizeObjects so that the buttons and bars follow the control's size.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            trkbarContrast = Bar(); trkbarBrightness = Bar();
            btnContrastBrightness = Btn("C/B", btnContrastBrightness_Click, btnContrastBrightness_MouseHover);
            btnROIContrast = Btn("ROI", btnROIContrast_Click, btnROIContrast_MouseHover);
            btnPan = Btn("Pan", btnPan_Click, btnPan_MouseHover);
            btnFirst = Btn("|<", btnFirst_Click, btnFirst_MouseHover);
            btnPrevious = Btn("<", btnPrevious_Click, btnPrevious_MouseHover);
            btnNext = Btn(">", btnNext_Click, btnNext_MouseHover);
            btnLast = Btn(">|", btnLast_Click, btnLast_MouseHover);
            OptimalButton = Btn("Optimal", OptimalButton_Click, OptimalButton_MouseHover);
            PatientButton = Btn("Patient", PatientButton_Click, PatientButton_MouseHover);
            AdjustLabel = Lbl("Adjusted", Color.Orange); lblImageInfo = Lbl("", Color.White);
            noTypeError = Lbl("No images of this type", Color.Yellow); noSubsequent = Lbl("No subsequent images", Color.Yellow);
            mouser = Lbl("", Color.Lime);
            AdjustLabel.Visible = noTypeError.Visible = noSubsequent.Visible = mouser.Visible = false;
            AdjustLabel.Click += AdjustLabel_Click;
            AdjustLabel.MouseHover += AdjustLabel_MouseHover;
            lblImageInfo.MouseHover += lblImageInfo_MouseHover;
            trkbarContrast.Scroll += trkbarContrast_Scroll;
            trkbarContrast.ValueChanged += trkbarContrast_ValueChanged;
            trkbarBrightness.Scroll += trkbarBrightness_Scroll;
            trkbarBrightness.ValueChanged += trkbarBrightness_ValueChanged;
            tmrCursor = new Timer(components) { Interval = 500 };
            tmrCursor.Tick += tmrCursor_Tick;
            mnuContext = new ContextMenuStrip(components);
            mnuShowMeasurements = new ToolStripMenuItem("Show measurements") { CheckOnClick = true };
            mnuShowMeasurements.CheckedChanged += (s, e) => imageViewer_ImageChanged(ImagePosition);
            mnuEdit = new ToolStripMenuItem("Edit image", null, mnuEdit_Click);
            mnu_ResetROIContrast = new ToolStripMenuItem("Reset ROI contrast", null, mnu_ResetROIContrast_Click);
            mnu_ResetContrastBrightness = new ToolStripMenuItem("Reset contrast/brightness", null, mnu_ResetContrastBrightness_Click);
            mnuDisplayWhenAdjust = new ToolStripMenuItem("Display 'Adjusted' when adjusted", null, mnuDisplayWhenAdjust_Click);
            mnuContext.Items.AddRange(new ToolStripItem[] { mnuShowMeasurements, mnuEdit, mnu_ResetROIContrast, mnu_ResetContrastBrightness, mnuDisplayWhenAdjust });
            SuspendLayout();
            Controls.AddRange(new Control[] { trkbarContrast, trkbarBrightness, btnContrastBrightness, btnROIContrast, btnPan, btnFirst, btnPrevious,
                btnNext, btnLast, OptimalButton, PatientButton, AdjustLabel, lblImageInfo, noTypeError, noSubsequent, mouser });
            BackColor = Color.Black;
            ContextMenuStrip = mnuContext;
            DoubleBuffered = true;
            Name = "ClinicalImageViewer";
            Size = new Size(480, 640);
            Load += ClinicalImageViewer_Load;
            Invalidated += ClinicalImageViewer_Invalidated;
            MouseEnter += ClinicalImageViewer_MouseEnter;
            Paint += ClinicalImageViewer_Paint;
            MouseDown += ClinicalImageViewer_MouseDown;
            MouseMove += ClinicalImageViewer_MouseMove;
            MouseUp += ClinicalImageViewer_MouseUp;
            Resize += (s, e) => PositionAndSizeObjects();
            ResumeLayout(false);
        }

        /// <summary>
        /// Both bars run from -100 to 100, where 0 means no change, and Render turns them into a
        /// factor and an offset; they start hidden until ShowContrastBars shows them.
        /// </summary>
        private static TrackBar Bar() =>
            new TrackBar { Orientation = Orientation.Vertical, Minimum = -100, Maximum = 100, TickFrequency = 20, Width = 45, Visible = false };

        private static Button Btn(string text, EventHandler click, EventHandler hover)
        {
            var b = new Button { Text = text, Size = new Size(56, 24), BackColor = SystemColors.Control, UseVisualStyleBackColor = false };
            b.Click += click;
            b.MouseHover += hover;
            return b;
        }

        private static Label Lbl(string text, Color color) =>
            new Label { Text = text, AutoSize = true, ForeColor = color, BackColor = Color.Transparent };
    }
}
