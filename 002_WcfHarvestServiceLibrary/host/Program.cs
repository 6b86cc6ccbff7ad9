using System;
using System.Configuration;
using System.ServiceModel;
using Mono.Unix;
using Mono.Unix.Native;
using WcfHarvestServiceLibrary;

/// <summary>
/// Hosts EmailHarvestService (BasicHttpBinding) on the address in appSettings HarvestServiceAddress, or the one given
/// as the first argument, until Ctrl+C or SIGTERM; then lets a harvest in progress finish.
/// </summary>
static class Program
{
    static void Main(string[] args)
    {
        var address = new Uri(args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["HarvestServiceAddress"]);
        var main = new MainCode();
        main.LoadEhState();
        var host = new ServiceHost(typeof(EmailHarvestService), address);
        host.AddServiceEndpoint(typeof(IEmailHarvestService), new BasicHttpBinding(), "");
        host.Open();
        Console.WriteLine($"EmailHarvestService listening on {address}");
        UnixSignal.WaitAny(new[] { new UnixSignal(Signum.SIGINT), new UnixSignal(Signum.SIGTERM) });
        main.WindItUp();
        host.Close();
        // On a thread of its own: Mono's ServiceHost leaves this one a finished TransactionScope, which fails every SqlConnection.Open.
        System.Threading.Tasks.Task.Run(() => Udp.clsUDP.SharedUdp.Close()).Wait();
        // Mono now and then waits on a finished thread pool thread after Main returns, so the process ends here.
        Environment.Exit(0);
    }
}
