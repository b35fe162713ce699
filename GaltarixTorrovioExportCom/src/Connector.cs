/*
 * Exposes a COM release script that the host drives through IKfxReleaseScript. Assigning
 * DocumentData wraps the host's IReleaseData in a ReleaseDataAdapter. OpenScript then builds a
 * Release around whichever adapter exists at that moment, so the data should be set first.
 * ReleaseDoc initialises the Logger and delegates to that Release, and CloseScript disposes the
 * adapter.
 */
using System;
using System.Runtime.InteropServices;
using Galtarix.ReleaseLib;
using Galtarix.TAPCommon.TAPLib;

namespace Galtarix.Torrovio.Export.Com
{
    [Guid("A4E30A28-0D37-475E-A1F6-472968ACA736")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("Galtarix.Torrovio.Export.1")]
    [ComVisible(true)]
    public class KfxReleaseScript : IKfxReleaseScript
    {
        #region Member Variables
        private bool _alreadyAttemptedLogin;
        /// <summary>
        /// Created in OpenScript and used by ReleaseDoc, so calling ReleaseDoc before OpenScript
        /// dereferences null.
        /// </summary>
        private Release _release;
        private ReleaseDataAdapter _releaseDataAdapter;
        #endregion

        #region Public Methods
        public KfxReturnValue OpenScript()
        {
            _alreadyAttemptedLogin = false;
            _release = new Release(_releaseDataAdapter);
            return KfxReturnValue.KFX_SUCCESS;
        }

        public KfxReturnValue CloseScript()
        {
            Logger.InitReleaseData(_releaseDataAdapter, My.Resources.Resources.ConnectorName);
            // The null check covers a close without any DocumentData assignment; the field still
            // holds the disposed adapter afterwards.
            if (_releaseDataAdapter != null) _releaseDataAdapter.Dispose();
            return KfxReturnValue.KFX_SUCCESS;
        }

        public KfxReturnValue ReleaseDoc()
        {
            Logger.InitReleaseData(_releaseDataAdapter, My.Resources.Resources.ConnectorName);
            // Release receives the adapter again at call time, together with the one it was built
            // with.
            return _release.ReleaseDoc(_releaseDataAdapter);
        }
        #endregion

        #region Public Properties
        public IReleaseData DocumentData
        {
            get
            {
                // Reading before any assignment throws NullReferenceException.
                return _releaseDataAdapter.IReleaseData;
            }
            set
            {
                // The first assignment creates the adapter; later ones dispose it and hand it the
                // new data, keeping the same adapter object that Release already holds.
                if (_releaseDataAdapter == null)
                {
                    _releaseDataAdapter = new ReleaseDataAdapter(value);
                }
                else
                {
                    _releaseDataAdapter.Dispose();
                    _releaseDataAdapter.IReleaseData = value;
                }
            }
        }
        #endregion
    }

    /// <summary>
    /// Dispatch-only interface, so COM clients reach these members through late binding.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IKfxReleaseScript
    {
        IReleaseData DocumentData { get; set; }
        KfxReturnValue OpenScript();
        KfxReturnValue CloseScript();
        KfxReturnValue ReleaseDoc();
    }
}
