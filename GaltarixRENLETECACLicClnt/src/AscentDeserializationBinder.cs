/*
 * Restricts which types a SOAP payload from the license server may deserialize into. BindToType
 * resolves the requested type and rejects anything that fails to resolve or fails IsExpectedType
 * by throwing SerializationException.
 */
using System;
using System.Runtime.Serialization;

namespace Galtarix.RENLETEC.ACLicClnt {
    internal sealed class AscentDeserializationBinder : SerializationBinder {
        public override Type BindToType(string assemblyName, string typeName) {
            // The name is rebuilt as "typeName, assemblyName" so Type.GetType loads from the named
            // assembly. If it cannot resolve, it returns null, which the next check turns into a
            // rejection.
            Type type = Type.GetType(string.Format("{0}, {1}", typeName, assemblyName));

            if (type == null || !IsExpectedType(type)) {
                throw new SerializationException(string.Format("Type '{0}, {1}' is not expected in a license server response.", typeName, assemblyName));
            }

            return type;
        }

        private static bool IsExpectedType(Type type) {
            // Arrays are judged by their innermost element type, so int[][] is checked as int.
            while (type.IsArray) {
                type = type.GetElementType();
            }

            if (type.IsPrimitive || type.IsEnum || type == typeof(string) || type == typeof(DateTime)
                || type == typeof(Guid) || type == typeof(decimal) || type == typeof(TimeSpan)) {
                return true;
            }

            // Any Exception subclass is accepted, whatever assembly defines it.
            if (typeof(Exception).IsAssignableFrom(type)) {
                return true;
            }

            System.Reflection.Assembly assembly = type.Assembly;
            if (assembly == typeof(Galtarix.RENLETEC.ACLicSrv.LicSrvException).Assembly
                || assembly == typeof(Galtarix.RENLETEC.Error.KfxException).Assembly
                || assembly == typeof(AscentDeserializationBinder).Assembly) {
                return true;
            }

            // Any other core-library type is refused unless its full name begins with
            // ListDictionaryInternal, the dictionary type behind Exception.Data.
            return assembly == typeof(object).Assembly
                && type.FullName != null
                && type.FullName.StartsWith("System.Collections.ListDictionaryInternal", StringComparison.Ordinal);
        }
    }
}
