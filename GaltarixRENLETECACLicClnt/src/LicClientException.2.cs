/*
 * Wraps license client failures as KfxException with a numeric error code. Text comes either from
 * a license client exception or from resource strings looked up by code, with optional extra info
 * in parentheses. Message puts "[code]" in front unless the text already starts with it.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Security.Permissions;
using Galtarix.SAL.Client;
using Galtarix.SAL.Client.Constants;
using Galtarix.SAL.Inf;
using KfxException = Galtarix.RENLETEC.Error.KfxException;
using KfxLogLevel = Galtarix.RENLETEC.Log.LogLevel;

namespace Galtarix.RENLETEC.ACLicClnt
{
    [Serializable()]
    [ComVisible(false)]
    public class LicClientException : KfxException
    {
        private const string cm_strPrefix = "AcLicClnt";

        protected static string GetErrorString(int nError, string strInfo)
        {
            return GetErrorString(new ACLicClntRes().GetString(nError), strInfo);
        }

        protected static string GetErrorString(string strMessage, string strInfo)
        {
            string strErr = strMessage;

            // Empty info leaves the text unchanged; text "X" with info "srv" becomes "X (srv)".
            if (strInfo.Length != 0)
            {
                strErr += " (" + strInfo + ")";
            }

            return strErr;
        }

        /// <summary>
        /// Keeps the source, code and message of the license client exception and nests it as the
        /// inner exception.
        /// </summary>
        internal LicClientException(SALicClientException oException)
            : base("",
                  oException.Source,
                  oException.Error,
                  oException.Message,
                  null,
                  oException)
        {
        }


        internal LicClientException(Object oSource, SALicErrorCodes nError)
            : base(LicClientException.cm_strPrefix, oSource, (int)nError, LicClientException.GetErrorString((int)nError, ""))
        {

        }

        internal LicClientException(Object oSource, int nError, string strInfo)
            : base("", oSource, nError, LicClientException.GetErrorString(nError, strInfo))
        {
        }

        protected LicClientException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        public override string Message
        {
            get
            {
                string strMessage = base.Message;
                string strError = "[" + Error + "]";

                // Stops the prefix from being added twice: with Error 5, "x" becomes "[5] x" and
                // "[5] x" stays as it is.
                if (strMessage.StartsWith(strError) == false)
                {
                    strMessage = strError + " " + strMessage;
                }

                return strMessage;
            }

        }

    }

}
