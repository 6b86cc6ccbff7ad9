/*
 * Checks that both arguments are GUIDs, then sets up the user connection and hosts a
 * ClinicalImageViewer in a form sized to the viewer. The images load when the form loads, and the
 * viewer's changes are saved as the form closes.
 */
using System;
using System.Windows.Forms;
using DAL;
using Imaging;

// Shows the images of one patient and image type in a ClinicalImageViewer.
// ImagingExample.exe PATIENT-ID IMAGE-TYPE-ID
static class Program
{
    [STAThread]
    static int Main(string[] args)
    {
        if (args.Length != 2 || !Guid.TryParse(args[0], out var patient) || !Guid.TryParse(args[1], out var type))
        {
            Console.Error.WriteLine("usage: ImagingExample.exe PATIENT-ID IMAGE-TYPE-ID");
            // Exit code 2 for bad arguments; 0 is returned once the form has closed.
            return 2;
        }
        Connection.InitializeUserConnection(SqlUsers.SlApps.Workstation, false);
        var viewer = new ClinicalImageViewer { Dock = DockStyle.Fill, SQLConnectionString = Properties.SlbeConnectionString };
        var form = new Form { Text = "Clinical images", ClientSize = viewer.Size };
        form.Controls.Add(viewer);
        form.Load += (s, e) => viewer.ShowImage(patient, type);
        form.FormClosing += (s, e) => viewer.SaveChanges();
        Application.Run(form);
        return 0;
    }
}
