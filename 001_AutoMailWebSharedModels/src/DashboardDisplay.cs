/*
 * Carries dashboard figures and service states as plain properties with no logic. Every count and
 * status is a string, so the text shown is whatever the filler puts in, and an unset value stays
 * null. News is the only collection and has no initialiser, so it is null until assigned.
 */
using System.Collections.Generic;

namespace AutoMail_Web.Shared.Models
{
    public class DashboardDisplay
    {
        /// <summary>
        /// Counts are strings rather than integers, so a value such as "12", or any other text,
        /// passes through unchanged.
        /// </summary>
        public string EmailCount { get; set; }
        public string PdfCount { get; set; }
        public string PrintCount { get; set; }
        public string EmailsBeingProcessed { get; set; }
        public string EmailsWaiting { get; set; }
        public string EmailsRetrying { get; set; }
        public string EmailsFailed  { get; set; }
        public string EmailsSent { get; set; }
        public string PdfsBeingProcessed { get; set; }
        public string PdfsWaiting { get; set; }
        public string PdfsJobsFailed { get; set; }
        public string PdfsBatchesFailed { get; set; }
        public string PdfsBatchesCompleted { get; set; }
        public string PdfJobsCompleted { get; set; }
        public string PrintJobsBeingProcessed { get; set; }
        public string PrintJobsWaiting { get; set; }
        public string PrintJobsFailed { get; set; }
        public string PrintJobsCompleted { get; set; }
        public string LicensedTo { get; set; }
        public string LicenceExpires { get; set; }
        public List<string> News { get; set; }
        public string Message { get; set; }
        public string AutoMailServiceStatus { get; set; }
        public string AutoMailPdfServiceStatus { get; set; }
        public string AutoMailPrintServiceStatus { get; set; }
        public string AutoMailVersion { get; set; }
        public string AutoMailWebVersion { get; set; }
    }
}
