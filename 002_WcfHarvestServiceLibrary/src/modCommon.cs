using System;

namespace WcfHarvestServiceLibrary
{
    /// <summary>
    /// State shared by every call of the service in this process.
    /// </summary>
    public static class modCommon
    {
        public static volatile bool Processing;
        public static EHState MyEhState;

        public static void LogAndReportError(string source, Exception ex)
        {
            new ErrorReporter.ErrorReporter("EmailHarvester", "").SendError($"EmailHarvestService - {source}", ex);
        }
    }
}
