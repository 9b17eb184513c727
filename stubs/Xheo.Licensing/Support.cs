// Stand-in for Xheo.Licensing's LicenseHelper, SupportInfo and MachineProfile.
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Xheo.Licensing
{
    public abstract class LicenseHelper
    {
        public virtual bool ProvidesSerialNumber => false;
        public virtual bool ProvidesSupportInfo => false;
        public virtual SupportInfo GetSupportInfo(ExtendedLicense license) => null;
    }

    public class SupportInfo
    {
        public bool IncludeAssemblies, IncludeDetails, IncludeSystemInfo, ShowWindow;
        public string Product, Company, Phone, Email, Url;
    }

    public class MachineProfile
    {
        public static MachineProfile Profile => new MachineProfile();

        /// <summary>Hex SHA-1 of this machine's name, processor count and operating system.</summary>
        public string Hash { get; } = string.Concat(SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(
            Environment.MachineName + "|" + Environment.ProcessorCount + "|" + Environment.OSVersion)).Select(b => b.ToString("x2")));
    }
}
