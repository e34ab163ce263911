// Stand-in for Spire.License (the Spire libraries are commercial and not served): the key is taken and not checked.
namespace Spire.License
{
    public static class LicenseProvider
    {
        public static void SetLicenseKey(string key) { }
    }
}
