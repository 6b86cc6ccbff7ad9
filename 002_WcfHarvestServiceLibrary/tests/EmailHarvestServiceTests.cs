/*
 * Integration tests that run the host program in a separate process and call it over WCF, against
 * a real database and a local SMTP server. HarvestFixture is shared by the test class. It starts
 * aiosmtpd writing into a maildir, points SystemSettings at that server and starts one host. Each
 * test inserts patients and parents tagged with the fixture's Tag, calls the service, then reads
 * the maildir and the HarvestedEmail columns. NewMail snapshots the maildir around an action so
 * that only the message that action delivered is read.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using DAL;
using Xunit;

namespace WcfHarvestServiceLibrary.Tests
{
    /// <summary>
    /// An SMTP server of its own (aiosmtpd into a maildir), made the transactional server in SystemSettings, then the
    /// host program. Every row the tests insert has the fixture's Tag as its last name.
    /// </summary>
    public sealed class HarvestFixture : IDisposable
    {
        public readonly string Tag = Guid.NewGuid().ToString("N");
        public readonly string Maildir = Path.Combine(Path.GetTempPath(), "harvest-mail-" + Guid.NewGuid().ToString("N"));
        private readonly Guid _server = Guid.NewGuid();
        /// <summary>
        /// Read once, when the fixture is built, so that Dispose can put back the server the
        /// database had; any result other than a Guid, such as DBNull, is restored as NULL.
        /// </summary>
        private readonly object _oldServer = DatabaseUtils.ExecuteScalar("SELECT SmtpServerTransID FROM SystemSettings");
        private readonly Process _smtp;
        public HarvestHostProcess Host { get; }
        public int SmtpPid => _smtp.Id;

        public HarvestFixture()
        {
            var port = HarvestHostProcess.FreePort();
            _smtp = Process.Start(new ProcessStartInfo("/usr/bin/python3", $"-m aiosmtpd -n -c aiosmtpd.handlers.Mailbox {Maildir} -l 127.0.0.1:{port}") { UseShellExecute = false });
            // Polls up to 100 times at 200 ms, about 20 s, until the server accepts a connection;
            // on timeout it carries on regardless.
            for (var i = 0; i < 100 && !Listening(port); i++) System.Threading.Thread.Sleep(200);
            // Plain SMTP on loopback, with no TLS and no authentication, which is what aiosmtpd is
            // started to offer.
            DatabaseUtils.ExecuteNonQuery($"INSERT INTO SmtpServers (SmtpServerID, ServerName, Port, TlsEnabled, Authenticate) VALUES ('{_server}', '127.0.0.1', {port}, 0, 0)");
            DatabaseUtils.ExecuteNonQuery($"UPDATE SystemSettings SET SmtpServerTransID = '{_server}'");
            // Started last, once the SMTP server and the setting that names it are in place.
            Host = new HarvestHostProcess();
        }

        private static bool Listening(int port)
        {
            try { new TcpClient("127.0.0.1", port).Close(); return true; } catch (SocketException) { return false; }
        }

        public void Dispose()
        {
            // The host is stopped first, so no call is running while its server setting and the
            // tagged rows are removed.
            Host.Dispose();
            // The WHERE clause restores the old server only if the setting still names this
            // fixture's server.
            DatabaseUtils.ExecuteNonQuery($"UPDATE SystemSettings SET SmtpServerTransID = {(_oldServer is Guid g ? $"'{g}'" : "NULL")} WHERE SmtpServerTransID = '{_server}'");
            DatabaseUtils.ExecuteNonQuery($"DELETE FROM SmtpServers WHERE SmtpServerID = '{_server}'");
            // Removes every patient and parent a test inserted, found by the Tag used as their
            // last name.
            DatabaseUtils.ExecuteNonQuery($"DELETE FROM Patients WHERE LastName = '{Tag}'");
            DatabaseUtils.ExecuteNonQuery($"DELETE FROM Parents WHERE FamilyName = '{Tag}'");
            _smtp.Kill();
            if (Directory.Exists(Maildir)) Directory.Delete(Maildir, true);
        }
    }

    public class EmailHarvestServiceTests : IClassFixture<HarvestFixture>
    {
        private readonly HarvestFixture _f;
        /// <summary>
        /// All tests in the class share one host through the fixture, so saved state carries from
        /// one test to the next unless a test sets it.
        /// </summary>
        private IEmailHarvestService Service => _f.Host.Service;

        public EmailHarvestServiceTests(HarvestFixture f) => _f = f;

        /// <summary>Tests that send e-mail: the host registers this machine's addresses for UDP, which must be 127.0.0.1 alone.</summary>
        private static void RequireLoopbackOnly()
        {
            // Only IPv4 addresses are checked; the test stops if any of them is not loopback.
            var addresses = Dns.GetHostAddresses(Dns.GetHostName()).Where(a => a.AddressFamily == AddressFamily.InterNetwork).ToList();
            if (addresses.Any(a => !IPAddress.IsLoopback(a)))
                throw new InvalidOperationException($"This host name resolves to {string.Join(", ", addresses)}: run the tests in their own network namespace (run-tests.sh).");
        }

        private Guid Patient(string email)
        {
            var id = Guid.NewGuid();
            DatabaseUtils.ExecuteNonQuery($"INSERT INTO Patients (PatientID, FirstName, LastName, Email, DOB, MobilePhone) VALUES ('{id}', 'Ann', '{_f.Tag}', '{email}', '2001-02-03', '0412 345 678')");
            return id;
        }

        private Guid Parent(string email)
        {
            var id = Guid.NewGuid();
            DatabaseUtils.ExecuteNonQuery($"INSERT INTO Parents (ParentID, GivenName, FamilyName, HomeEmail, MobilePhone) VALUES ('{id}', 'Bob', '{_f.Tag}', '{email}', '0400 000 000')");
            return id;
        }

        /// <summary>
        /// The key column is the table name without its trailing s: Patients gives PatientID and
        /// Parents gives ParentID. A NULL column becomes null through the as cast.
        /// </summary>
        private static string Harvested(string table, Guid id) =>
            DatabaseUtils.ExecuteScalar($"SELECT HarvestedEmail FROM {table} WHERE {table.TrimEnd('s')}ID = '{id}'") as string;

        /// <summary>The message that the action delivers, or null.</summary>
        private string NewMail(Action action)
        {
            var dir = Path.Combine(_f.Maildir, "new");
            // A missing new folder counts as holding no messages.
            string[] Files() => Directory.Exists(dir) ? Directory.GetFiles(dir) : new string[0];
            var before = Files();
            action();
            // Gives null when nothing new arrived, and throws if more than one message did.
            return Files().Except(before).Select(File.ReadAllText).SingleOrDefault();
        }

        private static List<string> CsvLines(string mail) =>
            mail.Substring(mail.IndexOf("\"FirstName\"")).Trim().Split('\n').Select(l => l.TrimEnd('\r')).ToList();

        [Fact]
        public void ServiceStartsAddsHarvestedEmailColumnsAndAnswers()
        {
            // Drops the columns first so that the new host has to add them again at start-up.
            foreach (var table in new[] { "Patients", "Parents" })
                if (DatabaseUtils.DbColumnExists(table, "HarvestedEmail")) DatabaseUtils.ExecuteNonQuery($"ALTER TABLE {table} DROP COLUMN HarvestedEmail");
            using (var host = new HarvestHostProcess())
            {
                Assert.True(DatabaseUtils.DbColumnExists("Patients", "HarvestedEmail") && DatabaseUtils.DbColumnExists("Parents", "HarvestedEmail"));
                var s = host.Service.GetEHState();
                // A fresh home folder means the defaults from the saved settings come back.
                Assert.Equal(("Monthly", "", DateTime.MinValue, 0), (s.CheckInterval, s.DestinationEmail, s.NextCheckDate, s.NumberHarvested));
                // No destination yet: the harvest stops before sending.
                host.Service.HarvestNow();
                Assert.Equal("Error harvesting: Invalid Destination Email", host.Service.GetEHState().Status);
            }
        }

        [Fact]
        public void GetEHStateReturnsTheSavedStateAndTheCountStillToHarvest()
        {
            var next = DateTime.Today.AddDays(3);
            Service.SetEHState(new EHState { CheckInterval = "Weekly", NextCheckDate = next, DestinationEmail = "saved@example.org" });
            // Taken before inserting, so the assertion measures only this test's rows against
            // whatever the database already holds.
            var before = Service.GetEHState().NumberToHarvest;
            // One more: an invalid address and a parent's address that a patient has are not counted.
            Patient($"count.{_f.Tag}@example.org");
            Patient($"not an address {_f.Tag}");
            Parent($"count.{_f.Tag}@example.org");
            // Stops the host with SIGTERM and starts it again in the same home folder, so the
            // values below come from the saved state.
            _f.Host.Restart();
            var s = Service.GetEHState();
            Assert.Equal(("Weekly", next, "saved@example.org", "State saved", before + 1), (s.CheckInterval, s.NextCheckDate, s.DestinationEmail, s.Status, s.NumberToHarvest));
        }

        [Fact]
        public void SetEHStateSavesAValidStateAndAnInvalidDestinationLeavesIt()
        {
            var next = DateTime.Today.AddDays(10);
            Service.SetEHState(new EHState { CheckInterval = "Daily", NextCheckDate = next, DestinationEmail = "ok@example.org" });
            var s = Service.GetEHState();
            // CheckInterval comes back as Monthly rather than the Daily that was sent, while the
            // date and destination are kept.
            Assert.Equal(("Monthly", next, "ok@example.org", "State saved"), (s.CheckInterval, s.NextCheckDate, s.DestinationEmail, s.Status));
            Service.SetEHState(new EHState { CheckInterval = "Weekly", NextCheckDate = next.AddDays(1), DestinationEmail = "not an address" });
            s = Service.GetEHState();
            // The invalid destination rejects the whole state: interval, date and destination all
            // keep their earlier values.
            Assert.Equal(("Monthly", next, "ok@example.org", "Error setting state: Invalid destination email"), (s.CheckInterval, s.NextCheckDate, s.DestinationEmail, s.Status));
        }

        [Fact]
        public void HarvestNowEmailsTheCsvMarksTheSourcesAndFindsNothingNewAfterwards()
        {
            RequireLoopbackOnly();
            string a = $"a.{_f.Tag}@example.org", b = $"b.{_f.Tag}@example.org", dest = $"dest.{_f.Tag}@example.org";
            var patient = Patient(a);
            Patient($"bad {_f.Tag}");
            // A parent who shares the patient's address: that address is sent once, and this
            // parent is left unmarked.
            var parentWithPatientsAddress = Parent(a);
            var parent = Parent(b);
            // A next date a year away shows that HarvestNow does not wait for it; afterwards the
            // next date becomes today plus 7 days for Weekly.
            Service.SetEHState(new EHState { CheckInterval = "Weekly", NextCheckDate = DateTime.Today.AddYears(1), DestinationEmail = dest });
            var mail = NewMail(Service.HarvestNow);
            var s = Service.GetEHState();
            Assert.Equal(("Harvest complete", DateTime.Today, DateTime.Today.AddDays(7)), (s.Status, s.LastCheckDate, s.NextCheckDate));
            var practice = DatabaseUtils.ExecuteScalar("SELECT PracticeName FROM SystemSettings");
            Assert.Contains($"To: {dest}", mail);
            Assert.Contains($"Subject: Emails harvested for {practice}", mail);
            var lines = CsvLines(mail);
            Assert.Equal("\"FirstName\",\"LastName\",\"Email\",\"DOB\",\"MobilePhone\",\"PracticeName\"", lines[0]);
            // Each line after the header is one harvested address, so the count matches
            // NumberHarvested.
            Assert.Equal(s.NumberHarvested, lines.Count - 1);
            Assert.Contains($"\"Ann\",\"{_f.Tag}\",\"{a}\",\"2001-02-03\",\"0412 345 678\",\"{practice}\"", lines);
            Assert.Contains($"\"Bob\",\"{_f.Tag}\",\"{b}\",\"\",\"0400 000 000\",\"{practice}\"", lines);
            Assert.Single(lines, l => l.Contains(a));
            Assert.DoesNotContain(lines, l => l.Contains("bad "));
            // HarvestedEmail holds the address that was sent for each marked row; the parent who
            // shares the patient's address stays NULL.
            Assert.Equal((a, null, b), (Harvested("Patients", patient), Harvested("Parents", parentWithPatientsAddress), Harvested("Parents", parent)));
            // A second harvest must not send any tagged row again, though other rows in the
            // database may appear.
            Assert.DoesNotContain(CsvLines(NewMail(Service.HarvestNow)), l => l.Contains(_f.Tag));
        }

        /// <summary>SIGTERM while the SMTP server holds the harvest's message: the host finishes the harvest and answers, then stops and removes its IPAddresses row.</summary>
        [Fact]
        public void SigtermDuringAHarvestStopsTheHostAfterItAndRemovesItsIpAddressesRow()
        {
            RequireLoopbackOnly();
            var d = $"d.{_f.Tag}@example.org";
            Patient(d);
            // Sends a signal through the kill program and waits for it to finish.
            void Kill(string signal, int pid) => Process.Start("kill", $"-{signal} {pid}").WaitForExit();
            // A separate host, since this test ends it; the fixture's host keeps serving the other
            // tests.
            using (var host = new HarvestHostProcess())
            {
                host.Service.SetEHState(new EHState { CheckInterval = "Weekly", NextCheckDate = DateTime.Today.AddYears(1), DestinationEmail = $"dest.{_f.Tag}@example.org" });
                var mail = NewMail(() =>
                {
                    // SIGSTOP freezes the SMTP server, so the harvest's send blocks and the
                    // harvest is still running when SIGTERM arrives.
                    Kill("STOP", _f.SmtpPid);
                    var harvest = Task.Run(host.Service.HarvestNow);
                    // 3 s lets the call reach the send and 1 s lets the host receive SIGTERM; then
                    // SIGCONT lets the message through.
                    Thread.Sleep(3000);
                    Kill("TERM", host.Process.Id);
                    Thread.Sleep(1000);
                    Kill("CONT", _f.SmtpPid);
                    // The call must return normally, because the host waits for calls in progress
                    // before it closes.
                    harvest.Wait();
                    // Allows the host up to 30 s to exit once the harvest has finished.
                    Assert.True(host.Process.WaitForExit(30000));
                });
                Assert.Contains(d, mail);
                Assert.Equal(0, host.Process.ExitCode);
                // The host's row in IPAddresses is keyed by its pid and must be gone after a
                // SIGTERM shutdown.
                Assert.Empty(DatabaseUtils.GetDataTable($"SELECT * FROM IPAddresses WHERE pid = {host.Process.Id}").Rows);
            }
        }

        [Fact]
        public void HarvestIfDueHarvestsOnlyWhenTheNextDateHasPassed()
        {
            RequireLoopbackOnly();
            var c = $"c.{_f.Tag}@example.org";
            var patient = Patient(c);
            // An hour ahead is not yet due, so HarvestIfDue sends nothing and the patient stays
            // unmarked.
            var state = new EHState { CheckInterval = "Monthly", NextCheckDate = DateTime.Now.AddHours(1), DestinationEmail = $"due.{_f.Tag}@example.org" };
            Service.SetEHState(state);
            Assert.Null(NewMail(Service.HarvestIfDue));
            Assert.Null(Harvested("Patients", patient));
            // A minute in the past makes the harvest due.
            state.NextCheckDate = DateTime.Now.AddMinutes(-1);
            Service.SetEHState(state);
            Assert.Contains(c, NewMail(Service.HarvestIfDue));
            var s = Service.GetEHState();
            // For Monthly, the next date becomes today plus one month, and the patient is marked
            // with the address that was sent.
            Assert.Equal(("Harvest complete", DateTime.Today.AddMonths(1), c), (s.Status, s.NextCheckDate, Harvested("Patients", patient)));
        }
    }
}
