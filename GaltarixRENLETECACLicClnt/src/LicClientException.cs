/*
 * Builds the error type this client throws, with the error code tied to the "AcLicClnt" prefix and
 * a message taken from the ACLicClntRes resources. ThrowLicClientException is the single place
 * where arbitrary exceptions become either a passed-through server or client exception or a new
 * LicClientException. The GetErrorString overloads build the message text before it reaches the
 * base constructor.
 */
using System;
using System.Runtime.Serialization;
using System.Runtime.InteropServices;
using Galtarix.ACLicDefsLib;
using Galtarix.RENLETEC.Xml;

namespace Galtarix.RENLETEC.ACLicClnt {
    /********************************************************************/
    /*! \if classdef
	 *  \class LicClientException
	 *               
	 *  \brief This class used to assign ACLic specific error ranges
	 * 
	 *  The exception is built up from Galtarix.RENLETEC.Error.KfxException. It has
     *  a prefix that is unique this assembly (eg AcLicClnt).
	 * 
	 *  \sa <a class="el" href="class_error_resource_1_1ErrorResource.html">ErrorResourceManager</a>  
	 */
    /********************************************************************/
    [Serializable]
    [ComVisible(false)]
    public class LicClientException : Galtarix.RENLETEC.Error.KfxException {
        private const string cm_strPrefix = "AcLicClnt";
        internal static void ThrowLicClientException(object oSource, System.Exception oException) {
            if (oException is LicClientException) {
                throw oException;
            }

            if ( oException is Galtarix.RENLETEC.ACLicSrv.LicSrvException ) {
                throw oException;
            }

            if (oException is System.Runtime.InteropServices.COMException) {
                System.Runtime.InteropServices.COMException oComExceptioin = (System.Runtime.InteropServices.COMException)oException;

                // Only the low 16 bits of the HRESULT are kept. For example, 0x80070005 becomes 5,
                // so the info text reads "5 " followed by the COM message.
                int Error = oComExceptioin.ErrorCode & 0xffff;

                throw new LicClientException(oSource, ACLicImpErrEnumTag.eLicImp_CCLi_HRError, Error.ToString() + " " + oComExceptioin.Message);
            }

            // Any other exception type is wrapped under the external-exception code, keeping only
            // its message.
            throw new LicClientException(oSource, ACLicImpErrEnumTag.eLicImp_CCLi_ExternalException, oException.Message) ;
        }

        protected static string GetErrorString(ACLicImpErrEnumTag nError, string strInfo) {
            ACLicClntRes oRENLETECRes = new ACLicClntRes();

            return GetErrorString(oRENLETECRes.GetString((int)nError), strInfo);
        }
        protected static string GetErrorString(string strMessage, string strInfo) {
            string strError = strMessage;

            // strInfo must not be null, because its Length is read. An empty string leaves the
            // message unchanged, while "srv1" turns "Server not found" into "Server not found
            // (srv1)".
            if (strInfo.Length != 0) {
                strError = strError + " (" + strInfo + ")";
            }

            return strError;
        }

        internal LicClientException(Galtarix.RENLETEC.Error.KfxException oException) : base(oException) {
        }

        internal LicClientException(object oSource, ACLicImpErrEnumTag nError) 
            : base(cm_strPrefix, oSource, (int) nError, GetErrorString(nError, "")) {
		}

        internal LicClientException(object oSource, ACLicImpErrEnumTag nError, string strInfo) 
            : base(cm_strPrefix, oSource, (int) nError, GetErrorString(nError, strInfo)) {
		}

        /// <summary>
        /// This overload takes the message text directly instead of looking it up in the resources,
        /// and it passes an empty prefix rather than "AcLicClnt".
        /// </summary>
        internal LicClientException(object oSource, ACLicImpErrEnumTag nError, string strMessage, string strInfo) 
            : base("", oSource, (int) nError, GetErrorString(strMessage, strInfo)) {
		}
        protected LicClientException(SerializationInfo info, StreamingContext context) : base(info, context) {
        }

        public override string Message{
            get {
                string strMsg = base.Message;
                // Error comes from the base exception, so code 12 with text "X" reads "[12] X".
                strMsg = "[" + Error + "] " + strMsg;
                return strMsg;
            }
        }
    }
    /// <summary>
    /// Resource lookups are keyed by this class's own full type name.
    /// </summary>
    internal class ACLicClntRes : Galtarix.RENLETEC.Error.KfxResourceManager {
        public ACLicClntRes() : base(typeof(ACLicClntRes).FullName) {
        }
    }
}
