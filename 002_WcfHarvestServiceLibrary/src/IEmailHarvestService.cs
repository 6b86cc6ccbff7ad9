/*
 * WCF contract for reading and saving the harvest state, harvesting at once, or harvesting only
 * when due.
 */
using System.ServiceModel;

namespace WcfHarvestServiceLibrary
{
    [ServiceContract]
    public interface IEmailHarvestService
    {
        [OperationContract]
        EHState GetEHState();

        [OperationContract]
        void SetEHState(EHState _EHState);

        [OperationContract]
        void HarvestNow();

        [OperationContract]
        void HarvestIfDue();
    }
}
