using System;
using System.Configuration;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;
using System.Threading;
using Mono.Unix;
using Mono.Unix.Native;
using WcfHarvestServiceLibrary;

/// <summary>
/// Hosts EmailHarvestService (BasicHttpBinding) on the address in appSettings HarvestServiceAddress, or the one given
/// as the first argument, until Ctrl+C or SIGTERM; then lets a harvest in progress finish and the calls in progress reply.
/// </summary>
static class Program
{
    static void Main(string[] args)
    {
        var address = new Uri(args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["HarvestServiceAddress"]);
        var main = new MainCode();
        main.LoadEhState();
        var host = new ServiceHost(typeof(EmailHarvestService), address);
        var endpoint = host.AddServiceEndpoint(typeof(IEmailHarvestService), new BasicHttpBinding(), "");
        var calls = new CallsInProgress();
        endpoint.Behaviors.Add(calls);
        foreach (var operation in endpoint.Contract.Operations)
            operation.Behaviors.Find<OperationBehaviorAttribute>().ReleaseInstanceMode = ReleaseInstanceMode.AfterCall;
        host.Open();
        Console.WriteLine($"EmailHarvestService listening on {address}");
        UnixSignal.WaitAny(new[] { new UnixSignal(Signum.SIGINT), new UnixSignal(Signum.SIGTERM) });
        main.WindItUp();
        // A call that ended the harvest may still be writing its reply, and Mono's Close disposes it under the writer.
        while (calls.Any) Thread.Sleep(100);
        host.Close();
        // On a thread of its own: Mono's ServiceHost leaves this one a finished TransactionScope, which fails every SqlConnection.Open.
        System.Threading.Tasks.Task.Run(() => Udp.clsUDP.SharedUdp.Close()).Wait();
        // Mono now and then waits on a finished thread pool thread after Main returns, so the process ends here.
        Environment.Exit(0);
    }
}

/// <summary>
/// Counts the service's calls from their start until their reply is sent: each call's instance is released after its reply.
/// </summary>
class CallsInProgress : IEndpointBehavior, IInstanceProvider
{
    private int _count;
    public bool Any => Volatile.Read(ref _count) > 0;

    public object GetInstance(InstanceContext instanceContext, Message message)
    {
        Interlocked.Increment(ref _count);
        return new EmailHarvestService();
    }

    public object GetInstance(InstanceContext instanceContext) => GetInstance(instanceContext, null);
    public void ReleaseInstance(InstanceContext instanceContext, object instance) => Interlocked.Decrement(ref _count);
    public void ApplyDispatchBehavior(ServiceEndpoint endpoint, EndpointDispatcher endpointDispatcher) => endpointDispatcher.DispatchRuntime.InstanceProvider = this;
    public void AddBindingParameters(ServiceEndpoint endpoint, BindingParameterCollection bindingParameters) { }
    public void ApplyClientBehavior(ServiceEndpoint endpoint, ClientRuntime clientRuntime) { }
    public void Validate(ServiceEndpoint endpoint) { }
}
