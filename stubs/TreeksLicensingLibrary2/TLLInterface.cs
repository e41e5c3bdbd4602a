// Stand-in for TreeksLicensingLibrary2 (EasyIntegration.TLLInterface), the commercial licensing
// library the service checks its licence with. It always refuses: there is no licence, MyLicense
// reports that, and every licensed count is 0. It makes no key and accepts none.
namespace TreeksLicensingLibrary2.EasyIntegration
{
    public class TLLInterface
    {
        public TLLInterface()
        {
            MyLicense = new LicenseInfo();
        }

        /// <summary>What the library knows of this machine's licence: here, that there is none.</summary>
        public LicenseInfo MyLicense { get; private set; }

        /// <summary>Always false: no licence is found, so no check passes.</summary>
        public bool CheckLicense()
        {
            return false;
        }

        /// <summary>The count a licence grants for a feature (players, processors, ...): always 0.</summary>
        public int GetFeatureCount(string name)
        {
            return 0;
        }
    }

    public class LicenseInfo
    {
        public bool IsValid { get { return false; } }
        public string Status { get { return "No licence"; } }
        public string LicensedTo { get { return ""; } }
        public int PlayerCount { get { return 0; } }
        public int ProcessorCount { get { return 0; } }
        public int DelayedManifestCount { get { return 0; } }
    }
}
