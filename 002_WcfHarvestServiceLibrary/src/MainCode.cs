/*
 * Harvests valid email addresses from patient and parent rows, mails them as CSV to a destination
 * address, and stores each sent address on its row so later runs skip it. Schedule and status live
 * in one shared state object on modCommon, loaded from and saved to application settings.
 * SetState, GetState and DoHarvest each claim a shared Processing flag through SetAsProcessing and
 * clear it in finally, so they run one at a time. A harvest runs GetEmailList, SendEmailList and
 * MarkAsHarvested, then moves NextCheckDate on by the interval and saves.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Mail;
using System.Threading;
using DAL;
using DAL.Models;
using EmailSms;
using ErrorReporter;
using WcfHarvestServiceLibrary.My;


namespace WcfHarvestServiceLibrary
{
    public class MainCode
    {
        private string _connString;

        /// <summary>
        /// Sets the connection string and makes sure both tables have a HarvestedEmail column.
        /// Errors are logged and reported rather than thrown, so the object is still created when
        /// either step fails.
        /// </summary>
        public MainCode()
        {
            try
            {
                InitConnString();
                CheckColumnsExist();
            }
            catch (Exception ex)
            {
                modCommon.LogAndReportError("New", ex);
            }
        }


        /// <summary>
        /// Static, so every MainCode instance in the process shares the same guard around
        /// modCommon.Processing.
        /// </summary>
        private static readonly object ProcessingLock = new object();

        /// <summary>
        /// Polls every 100 ms until it can claim the flag. The caller must clear the flag itself,
        /// which each public caller does in its finally block.
        /// </summary>
        private void SetAsProcessing()
        {
            while (true)
            {
                lock (ProcessingLock) // check and set in one step, so two calls can't both go on
                    if (!modCommon.Processing) { modCommon.Processing = true; return; }
                Thread.Sleep(100);
            }
        }


        public void SetState(EHState newEhState)
        {
            try
            {
                SetAsProcessing();
                // Checked before anything is copied, so a bad address changes nothing except the
                // error status set in catch.
                if (!Clean.IsValidEmail(newEhState.DestinationEmail)) throw new Exception("Invalid destination email");
                var myEhState = modCommon.MyEhState;
                // Any value other than exactly "Weekly", including null or "weekly", is stored as
                // "Monthly".
                switch (newEhState.CheckInterval)
                {
                    case "Weekly":
                        {
                            myEhState.CheckInterval = "Weekly";
                            break;
                        }

                    default:
                        {
                            myEhState.CheckInterval = "Monthly";
                            break;
                        }
                }

                // Taken as given, so a past date makes the next CheckForHarvest run a harvest
                // straight away.
                myEhState.NextCheckDate = newEhState.NextCheckDate;

                myEhState.DestinationEmail = newEhState.DestinationEmail;
                myEhState.Status = "State saved";
                // LastCheckDate and NumberHarvested are not touched here, so they are saved with
                // their existing values.
                SaveEhState();
            }
            catch (Exception ex)
            {
                modCommon.LogAndReportError("SetState", ex);
                modCommon.MyEhState.Status = $"Error setting state: {ex.Message}";
            }
            finally
            {
                // Cleared even after an error; without this, every later call would spin forever
                // in SetAsProcessing.
                modCommon.Processing = false;
            }
        }

        /// <summary>
        /// Returns a new object filled from the shared state, so callers can't change the stored
        /// state through it. The state is loaded from settings on first use.
        /// </summary>
        public EHState GetState()
        {
            var result = new EHState();
            try
            {
                SetAsProcessing();
                if (modCommon.MyEhState == null)
                    LoadEhState();
                result.DestinationEmail = modCommon.MyEhState.DestinationEmail;
                result.CheckInterval = modCommon.MyEhState.CheckInterval;
                result.LastCheckDate = modCommon.MyEhState.LastCheckDate;
                result.NextCheckDate = modCommon.MyEhState.NextCheckDate;
                result.NumberHarvested = modCommon.MyEhState.NumberHarvested;
                // Counted live by running the full GetEmailList queries, so every call reads the
                // database. NumberHarvested is instead the size of the last harvest.
                result.NumberToHarvest = CountOfEmails();
                result.Status = modCommon.MyEhState.Status;
            }
            catch (Exception ex)
            {
                modCommon.LogAndReportError("GetState", ex);
                // The caller still gets an object, with whatever fields were filled before the
                // error and the message in Status.
                result.Status = $"Error getting state: {ex.Message}";
            }
            finally
            {
                modCommon.Processing = false;
            }

            return result;
        }

        /// <summary>
        /// Harvests without looking at NextCheckDate; CheckForHarvest is the path that tests
        /// whether a harvest is due.
        /// </summary>
        public void DoHarvest()
        {
            try
            {
                SetAsProcessing();
                ValidateSettings();
                // Cleared first, so a failure below leaves only the error message that catch sets.
                modCommon.MyEhState.Status = null;
                var emails = GetEmailList();
                SendEmailList(emails);
                // Runs after sending, so if the send throws, nothing is marked and the same
                // addresses come back on the next run.
                MarkAsHarvested(emails);
                var myEhState = modCommon.MyEhState;
                // The count covers patients and parents together.
                myEhState.NumberHarvested = emails.Count;
                myEhState.Status = "Harvest complete";
                // Today rather than Now, so the next date is midnight: a weekly harvest at any
                // hour of day D falls due again from midnight of day D+7. AddMonths keeps the day
                // number but clamps it, so a run on the 31st next falls due on the last day of a
                // shorter month.
                myEhState.LastCheckDate = DateTime.Today;
                switch (myEhState.CheckInterval)
                {
                    case "Weekly":
                        {
                            myEhState.NextCheckDate = myEhState.LastCheckDate.AddDays(7);
                            break;
                        }

                    default:
                        {
                            myEhState.NextCheckDate = myEhState.LastCheckDate.AddMonths(1);
                            break;
                        }
                }

                SaveEhState();
            }
            catch (Exception ex)
            {
                modCommon.LogAndReportError("DoHarvest", ex);
                modCommon.MyEhState.Status = $"Error harvesting: {ex.Message}";
            }
            finally
            {
                modCommon.Processing = false;
            }
        }

        private void ValidateSettings()
        {
            // Repeats SetState's check because state loaded from settings reaches here without
            // passing through SetState.
            if (!Clean.IsValidEmail(modCommon.MyEhState.DestinationEmail)) throw new Exception("Invalid Destination Email");
        }

        public void CheckForHarvest()
        {
            // Reads the flag without the lock. DoHarvest claims it properly through
            // SetAsProcessing, so a second caller that slips past here waits there instead.
            while (modCommon.Processing)
                Thread.Sleep(100);
            if (modCommon.MyEhState == null)
                LoadEhState();
            if (modCommon.MyEhState.NextCheckDate < DateTime.Now && !modCommon.Processing)
                DoHarvest();
        }

        public void LoadEhState()
        {
            // Replaces the shared object. Status comes back from LastStatus, and NumberToHarvest
            // stays 0 because only GetState computes it.
            modCommon.MyEhState = new EHState();
            var myEhState = modCommon.MyEhState;
            myEhState.CheckInterval = MySettingsProperty.Settings.CheckInterval;
            myEhState.LastCheckDate = MySettingsProperty.Settings.LastCheckDate;
            myEhState.NumberHarvested = MySettingsProperty.Settings.NumberHarvested;
            myEhState.NextCheckDate = MySettingsProperty.Settings.NextCheckDate;
            myEhState.DestinationEmail = MySettingsProperty.Settings.DestinationEmail;
            myEhState.Status = MySettingsProperty.Settings.LastStatus;
        }

        /// <summary>
        /// Reverse of LoadEhState; NumberToHarvest is not saved.
        /// </summary>
        private static void SaveEhState()
        {
            var settings = MySettingsProperty.Settings;
            settings.CheckInterval = modCommon.MyEhState.CheckInterval;
            settings.LastCheckDate = modCommon.MyEhState.LastCheckDate;
            settings.NumberHarvested = modCommon.MyEhState.NumberHarvested;
            settings.NextCheckDate = modCommon.MyEhState.NextCheckDate;
            settings.DestinationEmail = modCommon.MyEhState.DestinationEmail;
            settings.LastStatus = modCommon.MyEhState.Status;
            settings.Save();
        }

        private void InitConnString()
        {
            Connection.InitializeUserConnection(SqlUsers.SlApps.EmailHarvester, false);
            _connString = Connection.UserConnectionString;
        }

        private void CheckColumnsExist()
        {
            // Adds a nullable varchar(200) HarvestedEmail column to Patients and to Parents when
            // it is missing. GetEmailList and MarkAsHarvested both depend on these columns.
            using (var conn = new System.Data.SqlClient.SqlConnection(_connString))
            {
                var da = new System.Data.SqlClient.SqlDataAdapter("Select * From Patients", conn);
                var dt = new System.Data.DataTable();
                // Get the Schema of the table
                da.FillSchema(dt, System.Data.SchemaType.Source);
                System.Data.SqlClient.SqlCommand command;
                // The connection is opened only for the ALTER, because FillSchema opens and closes
                // a closed connection by itself.
                if (!dt.Columns.Contains("HarvestedEmail"))
                {
                    command = new System.Data.SqlClient.SqlCommand("ALTER Table Patients Add HarvestedEmail varchar(200)", conn);
                    conn.Open();
                    command.ExecuteNonQuery();
                    conn.Close();
                }

                da = new System.Data.SqlClient.SqlDataAdapter("Select * from Parents", conn);
                dt = new System.Data.DataTable();
                // Get the Schema of the table
                da.FillSchema(dt, System.Data.SchemaType.Source);
                if (!dt.Columns.Contains("HarvestedEmail"))
                {
                    command = new System.Data.SqlClient.SqlCommand("ALTER Table Parents Add HarvestedEmail varchar(200)", conn);
                    conn.Open();
                    command.ExecuteNonQuery();
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Returns once no call holds the flag. It does not claim the flag, so a new call can start
        /// right after it returns.
        /// </summary>
        public void WindItUp()
        {
            while (modCommon.Processing)
                Thread.Sleep(100);
        }

        private int CountOfEmails()
        {
            var emails = GetEmailList();
            return emails.Count;
        }


        /// <summary>
        /// Patients come first. Parents are kept only if their HomeEmail matches no patient address
        /// in this list and no address already stored in Patients.HarvestedEmail, so an address
        /// shared by a patient and a parent is sent once, as the patient.
        /// </summary>
        public List<HarvestedEmail> GetEmailList()
        {
            // The SQL drops null and empty addresses and rows whose address equals their stored
            // HarvestedEmail, so a changed Email is picked up again. IsValidEmail then filters the
            // rows in memory.
            var patients = Patient.GetList("not Email is null and Email <> '' and ISNULL(Email,'') <> ISNULL(HarvestedEmail,'')").Where((p) => Clean.IsValidEmail(p.Email)).Select((p) => new HarvestedEmail(p)).ToList();
            var previouslyHarvested = DatabaseUtils.GetListOfString("Select HarvestedEmail from Patients where isnull(HarvestedEmail,'')<>''", "HarvestedEmail");
            // Concat is lazy, so the parent filter below walks both sequences again for each
            // parent it checks.
            var harvestedEmails = patients.Select((he) => he.Email).Concat(previouslyHarvested);
            var parentsResult = Parent.GetList("not HomeEmail is null and HomeEmail <> '' and ISNULL(HomeEmail,'') <> ISNULL(HarvestedEmail,'')").Where((parent) => Clean.IsValidEmail(parent.HomeEmail) && !harvestedEmails.Any((email) => email == parent.HomeEmail)).Select((parent) => new HarvestedEmail(parent)).ToList();
            return patients.Concat(parentsResult).ToList();
        }

        /// <summary>
        /// Writes a header plus one line per address, with every field quoted. Dob is written in
        /// its default string form and is not escaped.
        /// </summary>
        public string CreateCsv(List<HarvestedEmail> harvestedEmails)
        {
            var sb = new System.Text.StringBuilder();
            sb.AppendLine("\"FirstName\",\"LastName\",\"Email\",\"DOB\",\"MobilePhone\",\"PracticeName\"");
            harvestedEmails.ForEach((he) => sb.AppendLine($"\"{Csv(he.FirstName)}\",\"{Csv(he.LastName)}\",\"{Csv(he.Email)}\",\"{he.Dob}\",\"{Csv(he.MobilePhone)}\",\"{Csv(he.PracticeName)}\""));
            return sb.ToString();
        }

        /// <summary>
        /// Doubles embedded quotes, so O"Neil becomes O""Neil inside the quotes. A null field
        /// becomes an empty value in the interpolated line.
        /// </summary>
        private static string Csv(string field) => field?.Replace("\"", "\"\"");

        /// <summary>
        /// The CSV goes in the message body, not as an attachment. An empty list still sends a
        /// message that holds only the header line.
        /// </summary>
        private void SendEmailList(List<HarvestedEmail> harvestedEmails)
        {
            string csv = CreateCsv(harvestedEmails);
            var email = new Email();
            var systemSettings = SystemSettings.GetCachedSystemSettings(10);
            email.From = Email.FromOptions.Donotreply;
            email.Subject = $"Emails harvested for {systemSettings.PracticeName}";
            email.Body = csv;
            email.Send(new MailAddress(modCommon.MyEhState.DestinationEmail), SmtpServer.EmailTypes.Transactional, "SendEmailList");
        }

        private void MarkAsHarvested(List<HarvestedEmail> harvestedEmails)
        {
            // Storing the address on its source row is what GetEmailList compares against on the
            // next run. Entries whose Source is neither Patient nor Parent are skipped.
            harvestedEmails.ForEach((he) =>
            {
                switch (he.Source)
                {
                    case HarvestedEmail.Sources.Patient:
                        {
                            string cmdTxt = "UPDATE Patients SET HarvestedEmail = @Email WHERE PatientID = @SourceId";
                            ExecuteHarvestUpdate(cmdTxt, he.Email, he.SourceId.ToString());
                            break;
                        }

                    case HarvestedEmail.Sources.Parent:
                        {
                            string cmdTxt = "UPDATE Parents SET HarvestedEmail = @Email WHERE ParentID = @SourceId";
                            ExecuteHarvestUpdate(cmdTxt, he.Email, he.SourceId.ToString());
                            break;
                        }
                }
            });
        }

        private void ExecuteHarvestUpdate(string cmdTxt, string email, string sourceId)
        {
            // Opens a new connection for each row. A null value is stored as an empty string,
            // which GetEmailList's ISNULL(...,'') treats the same as null.
            using (var conn = new System.Data.SqlClient.SqlConnection(_connString))
            using (var cmd = new System.Data.SqlClient.SqlCommand(cmdTxt, conn))
            {
                cmd.Parameters.AddWithValue("@Email", email ?? string.Empty);
                cmd.Parameters.AddWithValue("@SourceId", sourceId ?? string.Empty);
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }
    }
}
