/*
 * Exposes a COM setup script that the host drives through IKfxReleaseSetupScript. SetupData wraps
 * the host's IReleaseSetupData in a ReleaseSetupDataAdapter, created on the first assignment and
 * reused afterwards. ActionEvent and RunUI share the single ActionEventHandler made in the
 * constructor and pass it the current adapter. Both catch every exception, log it and return
 * KFX_E_FAILURE, so none reaches the host. CloseScript disposes the adapter and closes the Logger.
 */
using System;
using System.Runtime.InteropServices;
using Galtarix.ReleaseLib;
using Galtarix.TAPCommon.TAPLib;
using Microsoft.VisualBasic;

namespace Galtarix.Torrovio.Export.Com
{
    [Guid("E705D44A-92C9-4C85-951A-6C80EE06C007")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("Galtarix.Torrovio.Export.Setup.1")]
    [ComVisible(true)]
    public class KfxReleaseSetupScript : IKfxReleaseSetupScript
    {
        #region Member Variables
        private ReleaseSetupDataAdapter _setupDataAdapter;
        /// <summary>
        /// Built once per script instance and used both by ActionEvent and by the Setup form in
        /// RunUI, so any state it keeps is shared by the two paths.
        /// </summary>
        private ActionEventHandler _actionEventHandler;
        #endregion

        #region Construction Code
        public KfxReleaseSetupScript()
        {
            _actionEventHandler = new ActionEventHandler();
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Does nothing; the setup data arrives separately through SetupData.
        /// </summary>
        public KfxReturnValue OpenScript()
        {
            return KfxReturnValue.KFX_SUCCESS;
        }

        public KfxReturnValue CloseScript()
        {
            // The null check covers a close before SetupData was ever assigned; Logger.Close runs
            // either way.
            if (_setupDataAdapter != null) _setupDataAdapter.Dispose();
            Logger.Close();
            return KfxReturnValue.KFX_SUCCESS;
        }

        public KfxReturnValue ActionEvent(ref KfxActionValue actionId, ref string data1, ref string data2)
        {
            try
            {
                // The adapter is read at call time, so null is passed if SetupData was never set;
                // the ref arguments let the handler write values back to the host.
                return _actionEventHandler.ActionEvent(_setupDataAdapter, ref actionId, ref data1, ref data2);
            }
            catch (Exception ex)
            {
                // The details go to the log; the host only sees the failure code.
                var exceptionMessage = Strings.Format("Exception not handled by ActionEvent {0}", ex.ToString());
                Logger.Log(exceptionMessage, false, Logger.TraceLevel.ERROR);
                return KfxReturnValue.KFX_E_FAILURE;
            }
        }

        public KfxReturnValue RunUI()
        {
            try
            {
                // A new Setup is made on every RunUI call, while the handler instance stays the
                // same.
                var setup = new Setup();
                return setup.ShowForm(_setupDataAdapter, _actionEventHandler);
            }
            catch (Exception ex)
            {
                // Failures while constructing Setup end up here as well as those thrown by
                // ShowForm.
                var exceptionMessage = Strings.Format("Exception not handled by ShowForm {0}", ex.ToString());
                Logger.Log(exceptionMessage, false, Logger.TraceLevel.ERROR);
                return KfxReturnValue.KFX_E_FAILURE;
            }
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// IKfxReleaseSetupScript.SetupData
        /// </summary>
        public IReleaseSetupData SetupData
        {
            get
            {
                // Reading before any assignment throws NullReferenceException.
                return _setupDataAdapter.IReleaseSetupData;
            }
            set
            {
                // The first assignment creates the adapter; later ones dispose it and give it the
                // new data, so the adapter object itself is never replaced.
                if (_setupDataAdapter == null)
                {
                    _setupDataAdapter = new ReleaseSetupDataAdapter(value);
                }
                else
                {
                    _setupDataAdapter.Dispose();
                    _setupDataAdapter.IReleaseSetupData = value;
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
    public interface IKfxReleaseSetupScript
    {
        IReleaseSetupData SetupData { get; set; }
        KfxReturnValue OpenScript();
        KfxReturnValue CloseScript();
        KfxReturnValue ActionEvent(ref KfxActionValue ActionID, ref string strData1, ref string strData2);
        KfxReturnValue RunUI();
    }
}
