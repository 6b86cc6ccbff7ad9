/*
 * Carries the harvest schedule, counts and status across the WCF boundary. Every property is a
 * data member, so all seven are serialized whenever a state is returned or accepted.
 */
using System.Runtime.Serialization;

namespace WcfHarvestServiceLibrary
{
    [DataContract()]
    public class EHState
    {

        [DataMember()]
        public System.DateTime LastCheckDate { get; set; }
        [DataMember()]
        public int NumberHarvested { get; set; }
        [DataMember()]
        public int NumberToHarvest { get; set; }
        [DataMember()]
        public string Status { get; set; }
        [DataMember()]
        public string CheckInterval { get; set; }
        [DataMember()]
        public System.DateTime NextCheckDate { get; set; }
        [DataMember()]
        public string DestinationEmail { get; set; }
    }
}
