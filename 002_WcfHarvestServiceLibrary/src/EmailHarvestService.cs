/*
 * Exposes the harvest operations as a WCF service by passing each call straight to one MainCode
 * built with the service object. All state, persistence and the one-at-a-time guard live in
 * MainCode and its shared module.
 */
using System.ServiceModel;

namespace WcfHarvestServiceLibrary
{
    public class EmailHarvestService : IEmailHarvestService
    {
        private MainCode _MainCode;

        public EmailHarvestService()
        {
            _MainCode = new MainCode();
        }

        public EHState GetEHState()
        {
            return _MainCode.GetState();
        }

        public void SetEHState(EHState _EHState)
        {
            _MainCode.SetState(_EHState);
        }

        public void HarvestNow()
        {
            _MainCode.DoHarvest();
        }

        public void HarvestIfDue()
        {
            _MainCode.CheckForHarvest();
        }
    }
}
