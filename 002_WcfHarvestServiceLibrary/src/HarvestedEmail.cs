/*
 * Turns a patient or a parent into one set of fields for a harvested address. Source and SourceId
 * record which table and row it came from. The date of birth becomes text, and the practice name
 * is read from cached system settings each time an instance is made.
 */
using System;
using DAL.Models;

namespace WcfHarvestServiceLibrary
{
    /// <summary>
    /// One address to harvest, taken from a patient or from a parent (the family's home e-mail).
    /// </summary>
    public class HarvestedEmail
    {
        public enum Sources { Patient, Parent }

        public string Email { get; }
        public string FirstName { get; }
        public string LastName { get; }
        public string Dob { get; }
        public string MobilePhone { get; }
        public string PracticeName { get; } = SystemSettings.GetCachedSystemSettings(10).PracticeName;
        public Sources Source { get; }
        public Guid SourceId { get; }

        public HarvestedEmail(Patient patient)
        {
            Email = patient.Email;
            FirstName = patient.FirstName;
            LastName = patient.LastName;
            // A DOB equal to DateTime.MinValue gives an empty string; 3 February 2001 gives
            // 2001-02-03, the form the harvest CSV carries.
            Dob = patient.DOB == DateTime.MinValue ? "" : patient.DOB.ToString("yyyy-MM-dd");
            MobilePhone = patient.MobilePhone;
            Source = Sources.Patient;
            SourceId = patient.PatientID;
        }

        public HarvestedEmail(Parent parent)
        {
            Email = parent.HomeEmail;
            FirstName = parent.GivenName;
            LastName = parent.FamilyName;
            // Parents carry no date of birth here, so this field is always empty for them.
            Dob = "";
            MobilePhone = parent.MobilePhone;
            Source = Sources.Parent;
            SourceId = parent.ParentID;
        }
    }
}
