using System;

using Galtarix.SAL.Client;

namespace Galtarix.RENLETEC.ACLicClnt
{
    /// <summary>
    /// In LicClientConnetion class CaptureLicClientConnection class overwrites 
    /// OnRetry method and raises the RetryEvent to pass the event to 
    /// LicClientConnection class. 
    /// </summary>
    class CaptureLicClientConnection : SALicClientConnection
    {
        public event EventHandler RetryEvent;

        public CaptureLicClientConnection()
        {
            // Retry is switched on at construction, so OnRetry fires on failed attempts from the
            // first call without callers having to enable it.
            Retry = true;
        }

        /// <summary>
        /// Forwards each retry to RetryEvent before letting the base class carry on, so listeners
        /// see the failure while the retry still happens.
        /// </summary>
        public override void OnRetry(SARetryCallbackArgs args)
        {
            if (RetryEvent != null)
            {
                // The expected response is cast straight across to LicClientErrResponseEnum, so
                // the two enums must keep the same numeric values.
                RetryEvent(this, new LicClientConnection.RetryEventArgs(args.RetryException, (ACLicSrv.LicClientErrResponseEnum)args.ExpectedResponse));
            }
            base.OnRetry(args);
        }
    }
}
