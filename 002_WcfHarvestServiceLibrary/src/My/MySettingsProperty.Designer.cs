namespace WcfHarvestServiceLibrary.My
{
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class MySettingsProperty
    {
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
        internal static global::WcfHarvestServiceLibrary.My.MySettings Settings
        {
            get
            {
                return global::WcfHarvestServiceLibrary.My.MySettings.Default;
            }
        }
    }
}
