// Stand-in for Xheo.Licensing's ExtendedLicenseProvider: no licence exists here, so LicenseManager.Validate throws LicenseException.
using System;
using System.ComponentModel;

namespace Xheo.Licensing
{
    public class ExtendedLicenseProvider : LicenseProvider
    {
        static ExtendedLicense supplied;

        /// <summary>For tests only: GetLicense returns this licence object until it is taken back with null.
        /// Nothing in the program calls it; no file, key or setting sets it.</summary>
        public static void SupplyLicense(ExtendedLicense license) => supplied = license;

        public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions)
        {
            if (supplied != null) return supplied;
            if (allowExceptions) throw new LicenseException(type, instance, "No valid licence was found for " + type + ".");
            return null;
        }
    }
}
