namespace Galtarix.Torrovio.Export.Com.My.Resources {
    using System.Globalization;
    using System.Resources;

    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    internal static class Resources {
        private static ResourceManager resourceMan;

        internal static ResourceManager ResourceManager {
            get {
                if (resourceMan == null) {
                    resourceMan = new ResourceManager("Galtarix.Torrovio.Export.Com.My.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static CultureInfo Culture { get; set; }

        /// <summary>
        ///   Looks up a localized string similar to Torrovio.
        /// </summary>
        internal static string ConnectorName {
            get { return ResourceManager.GetString("ConnectorName", Culture); }
        }
    }
}
