// Stand-in for the licence server (a WCF service for the contract in AltaVex's ServiceReference1), which can't be had here.
// It ALWAYS refuses: every request is answered "danger" with a status that is not SUCCESS, so it never grants a session,
// a seat, a login or an activation. It listens where, and with the binding that, the caller's config gives its client endpoint.
using System;
using System.ServiceModel;
using AltaVex.ServiceReference1;

namespace LicenceServerStandIn
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
    public class RefusingLicenceServer : IService1
    {
        /// <summary>Opens the service at the configured endpoint ("wsHttpBinding_IService"); close the host to stop it.</summary>
        public static ServiceHost Start()
        {
            var endpoint = new ChannelFactory<IService1>("wsHttpBinding_IService").Endpoint;
            var host = new ServiceHost(new RefusingLicenceServer(), endpoint.Address.Uri);
            host.AddServiceEndpoint(typeof(IService1), endpoint.Binding, "");
            host.Open();
            return host;
        }

        static string Refuse(CompositeType param)
        {
            if (param != null && param.m_OperationRequest != null && param.m_OperationRequest.Length > 0)
            {
                param.m_OperationRequest[0] = "REFUSED:" + param.m_OperationRequest[0];
            }
            return "danger";
        }

        public string GetData(int value) { return "danger"; }
        public string RequestParameter2(ref CompositeType param) { return Refuse(param); }
        public void RequestParameterEV(CompositeType param) { }
        public string RequestParameterEV_ReqGet(ref CompositeType param) { return Refuse(param); }
        public string RequestParameterDB(ref CompositeType param) { return Refuse(param); }
        public string SessionUpkeep(ref CompositeType param) { return Refuse(param); }
        public string RequestReceiveFile(ref CompositeType param) { return Refuse(param); }
        public string SendFile(ref CompositeType param) { return Refuse(param); }
        public void BlastSessionClose() { }
        public void TestParameterOneWayTrue(int a) { }
        public int TestParameterOneWayFalse(int a) { return -1; }
        public CompositeType RequestParameterZero() { return null; }
    }
}
