using System;

using Galtarix.SAL.Client;

namespace Galtarix.RENLETEC.ACLicClnt
{
    /// <summary>
    /// In LicClientClusteredConnetion class CaptureLicClientClusteredConnection class overwrites 
    /// OnRetry method and raises the RetryEvent to pass the event to 
    /// LicClientClusteredConnection class. 
    /// </summary>
    class CaptureLicClientClusteredConnection : SALicClientSharedConnection
    {
        public event EventHandler RetryEvent;

        public CaptureLicClientClusteredConnection(string clusterID) : base(clusterID)
        {
            // Retry is switched on here too, matching the non-clustered connection, so retry
            // reporting works the same for clustered licenses.
            Retry = true;
        }

        public override void OnRetry(SARetryCallbackArgs args)
        {
            if (RetryEvent != null)
            {
                // Uses the same RetryEventArgs as the plain connection, so one handler can serve
                // both connection kinds.
                RetryEvent(this, new LicClientConnection.RetryEventArgs(args.RetryException, (ACLicSrv.LicClientErrResponseEnum)args.ExpectedResponse));
            }
            base.OnRetry(args);
        }
    }

}
