/*
 * Holds configuration values as plain settable properties; licence expiry is kept as a string, not
 * a DateTime, so no date parsing happens here.
 */
namespace AutoMail_Web.Shared.Models
{
    public class Config
    {
        public string LicensedTo { get; set; }
        public string LicenceExpires { get; set; }
        public string DefaultEmailFrom { get; set; }
        public bool WebMonitorOptionEnabled { get; set; }
        public string AutoMailRootDirectory { get; set; }
        public int DisplayCount { get; set; }
        public string StartupMessage { get; set; }
    }
}
