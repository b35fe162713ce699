/*
 * Restricts which types the SOAP deserialization of license server responses may resolve.
 * BindToType loads each requested type by name, and IsPermittedType accepts it only if it is a
 * listed simple type, an exception type or a type from the license server's exception assembly.
 */
using System;

namespace Galtarix.RENLETEC.ACLicClnt
{
    sealed class AscentDeserializationBinder : System.Runtime.Serialization.SerializationBinder
    { 
        /// <summary>
        /// Read once from a fresh Exception, so the runtime's dictionary type behind Exception.Data
        /// is accepted without being named.
        /// </summary>
        private static readonly System.Type ms_oExceptionDataType = new Exception().Data.GetType();

        public override System.Type BindToType(string assemblyName, string typeName)
        { 
            System.Type oType = System.Type.GetType(String.Format("{0}, {1}", typeName, assemblyName)); 
            // An unresolvable name (null) and a disallowed type both raise SerializationException,
            // which stops deserialization instead of binding.
            if (oType == null || !IsPermittedType(oType))
            {
                throw new System.Runtime.Serialization.SerializationException(String.Format("Type '{0}, {1}' is not permitted in a license server response.", typeName, assemblyName));
            }
            return oType;
        }

        private static bool IsPermittedType(System.Type oType)
        {
            // Arrays, including nested ones such as string[][], are judged by their innermost
            // element type, so object[] is refused because object itself is not accepted.
            while (oType.IsArray)
            {
                oType = oType.GetElementType();
            }
            return oType.IsPrimitive
                || oType.IsEnum
                || oType == typeof(string)
                || oType == typeof(decimal)
                || oType == typeof(DateTime)
                || oType == typeof(TimeSpan)
                || oType == typeof(Guid)
                || oType == ms_oExceptionDataType
                || typeof(Exception).IsAssignableFrom(oType)
                || oType.Assembly == typeof(Galtarix.RENLETEC.ACLicSrv.LicSrvException).Assembly;
        }
    }
}
