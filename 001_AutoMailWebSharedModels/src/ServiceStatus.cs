/*
 * Holds three service statuses as strings; no checking is applied here.
 */
namespace AutoMail_Web.Shared.Models
{
    public class ServiceStatus
    {
        public string AutoMailEmailServiceStatus { get; set; }
        public string AutoMailPdfServiceStatus { get; set; }
        public string AutoMailPrintServiceStatus { get; set; }
    }
}
