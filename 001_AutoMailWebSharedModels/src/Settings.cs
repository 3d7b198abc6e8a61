/*
 * Maps an XML document whose root element is Settings onto one object for use with XmlSerializer,
 * with one string property per child element. Every stored value is kept as raw text, including
 * on/off flags, ports, counts and delays, so parsing and defaults belong to the callers. An
 * element missing from the XML leaves its property null. Some properties also carry a Display
 * attribute giving a label, a sort order and a group. The read-only path properties at the end are
 * derived from RootDirectory on each read and are not written to XML.
 */
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace AutoMail_Web.Shared.Models
{
    /// <summary>
    /// XmlRoot fixes the root element name, so the XML must start with a Settings element whatever
    /// the class is called. XmlSerializer creates the object through the implicit public
    /// parameterless constructor.
    /// </summary>
    [XmlRoot(ElementName = "Settings")]
    public class Settings
    {

        /// <summary>
        /// Element names are matched case-sensitively. A property can be renamed without changing
        /// the XML format as long as its ElementName stays the same. SMTPServer has no Display
        /// attribute, so it has no label, order or group.
        /// </summary>
        [XmlElement(ElementName = "SMTPServer")]
        public string SMTPServer { get; set; }

        /// <summary>
        /// Display Order values are spaced in tens and do not follow declaration order. Sorting by
        /// Order gives EmailFrom (20), then PDFWatchPath (30), and so on, while some low orders
        /// such as JobSeparators (80) are declared much further down.
        /// </summary>
        [XmlElement(ElementName = "EmailFrom")]
        [Display(Name = "Email from address", Order = 20, GroupName = "General")]
        public string EmailFrom { get; set; }

        [XmlElement(ElementName = "PDFWatchPath")]
        [Display(Name = "Directory to watch for source PDF files", Order = 30, GroupName = "General")]
        public string PDFWatchPath { get; set; }

        [XmlElement(ElementName = "ErrorToAddress")]
        [Display(Name = "Email address to send errors", Order = 40, GroupName = "General")]
        public string ErrorToAddress { get; set; }

        [XmlElement(ElementName = "JobErrorEmailAddress")]
        [Display(Name = "Email address to send invalid content notifications", Order = 50, GroupName = "General")]
        public string JobErrorEmailAddress { get; set; }

        [XmlElement(ElementName = "NotifyAddress")]
        [Display(Name = "Email address to send notifications", Order = 60, GroupName = "General")]
        public string NotifyAddress { get; set; }

        /// <summary>
        /// A flag held as text: the class accepts any string, including an empty one, without
        /// checking it.
        /// </summary>
        [XmlElement(ElementName = "NotifyIncludeAttachment")]
        [Display(Name = "Include attachments with notifications", Order = 70, GroupName = "General")]
        public string NotifyIncludeAttachment { get; set; }

        [XmlElement(ElementName = "AutomailWatchDirectory")]
        [Display(Name = "Email script watch directory", Order = 150, GroupName = "Options")]
        public string AutomailWatchDirectory { get; set; }

        [XmlElement(ElementName = "Logging")]
        [Display(Name = "Log level", Order = 200, GroupName = "Options")]
        public string Logging { get; set; }

        /// <summary>
        /// RootDirectory is the base of every derived path at the end of the class. It must end
        /// with a backslash, because those paths are joined to it by plain concatenation.
        /// </summary>
        [XmlElement(ElementName = "RootDirectory")]
        [Display(Name = "Root directory", Order = 140, GroupName = "Options")]
        public string RootDirectory { get; set; }

        [XmlElement(ElementName = "LogDirectoryPath")]
        [Display(Name = "Log directory", Order = 180, GroupName = "Options")]
        public string LogDirectoryPath { get; set; }

        [XmlElement(ElementName = "JobSeparators")]
        [Display(Name = "Unique keywords or phrases to define separator pages", Order = 80, GroupName = "Options")]
        public string JobSeparators { get; set; }

        /// <summary>
        /// Unlike SleepBeforeProcessingPdfFile below, this delay has no Display attribute. Both are
        /// text, so their number format is not checked here.
        /// </summary>
        [XmlElement(ElementName = "SleepBeforeProcessingFile")]
        public string SleepBeforeProcessingFile { get; set; }

        [XmlElement(ElementName = "SleepBeforeProcessingPdfFile")]
        [Display(Name = "Delay processing", Order = 100, GroupName = "Options")]
        public string SleepBeforeProcessingPdfFile { get; set; }

        /// <summary>
        /// Sorting by Order alone interleaves the groups. BatchMode (230, Options) falls between
        /// UseHTMLTemplate (220, Email) and DeliveryNotifications (240, Email).
        /// </summary>
        [XmlElement(ElementName = "BatchMode")]
        [Display(Name = "Group multiple attachments in a single email", Order = 230, GroupName = "Options")]
        public string BatchMode { get; set; }

        /// <summary>
        /// SetLeftMargin (120) and LeftMargin (130) sort next to each other. FreeText, at 135,
        /// sorts between LeftMargin and RootDirectory (140).
        /// </summary>
        [XmlElement(ElementName = "SetLeftMargin")]
        [Display(Name = "Set left margin of email text", Order = 120, GroupName = "Options")]
        public string SetLeftMargin { get; set; }

        [XmlElement(ElementName = "LeftMargin")]
        [Display(Name = "Left margin", Order = 130, GroupName = "Options")]
        public string LeftMargin { get; set; }

        [XmlElement(ElementName = "OnErrorRejectAll")]
        [Display(Name = "On error reject the whole source file", Order = 110, GroupName = "Options")]
        public string OnErrorRejectAll { get; set; }

        [XmlElement(ElementName = "KeepOriginal")]
        [Display(Name = "Keep original source PDF", Order = 90, GroupName = "Options")]
        public string KeepOriginal { get; set; }

        [XmlElement(ElementName = "EnforceEnd")]
        [Display(Name = "Use :ENDDOC in email scripts", Order = 160, GroupName = "Options")]
        public string EnforceEnd { get; set; }

        /// <summary>
        /// Has no Display attribute, like most of the settings from here down, so only its XML
        /// mapping applies.
        /// </summary>
        [XmlElement(ElementName = "FaxServer")]
        public string FaxServer { get; set; }

        [XmlElement(ElementName = "FreeText")]
        [Display(Name = "Free text", Order = 135, GroupName = "Options")]
        public string FreeText { get; set; }

        [XmlElement(ElementName = "UseSignedEmail")]
        public string UseSignedEmail { get; set; }

        [XmlElement(ElementName = "CerPath")]
        public string CerPath { get; set; }

        [XmlElement(ElementName = "DeliveryNotifications")]
        [Display(Name = "Request delivery notification", Order = 240, GroupName = "Email")]
        public string DeliveryNotifications { get; set; }

        [XmlElement(ElementName = "UseSMTPAuthentication")]
        public string UseSMTPAuthentication { get; set; }

        [XmlElement(ElementName = "SMTPUser")]
        public string SMTPUser { get; set; }

        /// <summary>
        /// The port is text, so a non-numeric or empty value is stored as it is.
        /// </summary>
        [XmlElement(ElementName = "SMTPPort")]
        public string SMTPPort { get; set; }

        [XmlElement(ElementName = "UseHTMLBody")]
        [Display(Name = "Use HTML email body", Order = 210, GroupName = "Email")]
        public string UseHTMLBody { get; set; }

        [XmlElement(ElementName = "UseTLS")]
        public string UseTLS { get; set; }

        [XmlElement(ElementName = "AskMoveFolder")]
        public string AskMoveFolder { get; set; }

        /// <summary>
        /// The label names a two-month period, but the property holds only a flag string; no age
        /// value is stored with it.
        /// </summary>
        [XmlElement(ElementName = "CleanUpLogs")]
        [Display(Name = "Delete old log files after two months", Order = 190, GroupName = "Options")]
        public string CleanUpLogs { get; set; }

        [XmlElement(ElementName = "PDFEncryptionLevel")]
        public string PDFEncryptionLevel { get; set; }

        [XmlElement(ElementName = "LastSuccessfulCommunicationWithLicensingServer")]
        public string LastSuccessfulCommunicationWithLicensingServer { get; set; }

        [XmlElement(ElementName = "UseProxy")]
        public string UseProxy { get; set; }

        [XmlElement(ElementName = "ProxyPath")]
        public string ProxyPath { get; set; }

        [XmlElement(ElementName = "ProxyUser")]
        public string ProxyUser { get; set; }

        [XmlElement(ElementName = "VersionCheck")]
        public string VersionCheck { get; set; }

        [XmlElement(ElementName = "EOLCheck")]
        public string EOLCheck { get; set; }

        [XmlElement(ElementName = "UseHTMLTemplate")]
        [Display(Name = "Use default HTML template", Order = 220, GroupName = "Email")]
        public string UseHTMLTemplate { get; set; }

        [XmlElement(ElementName = "SendStatistics")]
        public string SendStatistics { get; set; }

        [XmlElement(ElementName = "ArchiveFileOption")]
        public string ArchiveFileOption { get; set; }

        /// <summary>
        /// These three counts are text elements in the same document as the settings, so they are
        /// read and written together with them.
        /// </summary>
        [XmlElement(ElementName = "EmailCount")]
        public string EmailCount { get; set; }

        [XmlElement(ElementName = "PDFCount")]
        public string PDFCount { get; set; }

        [XmlElement(ElementName = "PrintCount")]
        public string PrintCount { get; set; }

        /// <summary>
        /// A day count stored as text; zero, negative and non-numeric values are all accepted here.
        /// </summary>
        [XmlElement(ElementName = "ArchiveFileAfterDays")]
        public string ArchiveFileAfterDays { get; set; }

        [XmlElement(ElementName = "AskStats")]
        public string AskStats { get; set; }

        [XmlElement(ElementName = "DmsDefaultTemplate")]
        public string DmsDefaultTemplate { get; set; }

        [XmlElement(ElementName = "DmsDropFolderPath")]
        public string DmsDropFolderPath { get; set; }

        [XmlElement(ElementName = "DmsEnabled")]
        public string DmsEnabled { get; set; }

        [XmlElement(ElementName = "DmsFilenamePrefix")]
        public string DmsFilenamePrefix { get; set; }

        [XmlElement(ElementName = "WebPort")]
        public string WebPort { get; set; }

        [XmlElement(ElementName = "DmsMatchProfiledFileExtension")]
        public string DmsMatchProfiledFileExtension { get; set; }

        [XmlElement(ElementName = "DirectSendWatchFolder")]
        public string DirectSendWatchFolder { get; set; }

        [XmlElement(ElementName = "CleanUpInterval")]
        public string CleanUpInterval { get; set; }

        [XmlElement(ElementName = "QuestWatch")]
        public string QuestWatch { get; set; }

        [XmlElement(ElementName = "PDFEncrypt")]
        public string PDFEncrypt { get; set; }

        /// <summary>
        /// PDFRestrictions is followed by eight separate PDFRestrictionsAllow flags. Each is its
        /// own top-level element rather than part of a nested group.
        /// </summary>
        [XmlElement(ElementName = "PDFRestrictions")]
        public string PDFRestrictions { get; set; }

        [XmlElement(ElementName = "PDFRestrictionsAllowCopy")]
        public string PDFRestrictionsAllowCopy { get; set; }

        [XmlElement(ElementName = "PDFRestrictionsAllowPrint")]
        public string PDFRestrictionsAllowPrint { get; set; }

        [XmlElement(ElementName = "PDFRestrictionsAllowChange")]
        public string PDFRestrictionsAllowChange { get; set; }

        [XmlElement(ElementName = "PDFRestrictionsAllowAnnotations")]
        public string PDFRestrictionsAllowAnnotations { get; set; }

        [XmlElement(ElementName = "PDFRestrictionsAllowFieldFilling")]
        public string PDFRestrictionsAllowFieldFilling { get; set; }

        [XmlElement(ElementName = "PDFRestrictionsAllowCopyForAccessibility")]
        public string PDFRestrictionsAllowCopyForAccessibility { get; set; }

        [XmlElement(ElementName = "PDFRestrictionsAllowAssembly")]
        public string PDFRestrictionsAllowAssembly { get; set; }

        [XmlElement(ElementName = "PDFRestrictionsAllowFullPrint")]
        public string PDFRestrictionsAllowFullPrint { get; set; }

        [XmlElement(ElementName = "EmailRetryHours")]
        [Display(Name = "Number of hours to retry sending failed emails to server", Order = 260, GroupName = "Email")]
        public string EmailRetryHours { get; set; }

        /// <summary>
        /// The four restart flags are ordinary text elements; nothing in this class sets or clears
        /// them.
        /// </summary>
        [XmlElement(ElementName = "AutoMailServiceRequiresRestart")]
        public string AutoMailServiceRequiresRestart { get; set; }

        [XmlElement(ElementName = "PdfServiceRequiresRestart")]
        public string PdfServiceRequiresRestart { get; set; }

        [XmlElement(ElementName = "PrintServiceRequiresRestart")]
        public string PrintServiceRequiresRestart { get; set; }

        [XmlElement(ElementName = "LicenceServiceRequiresRestart")]
        public string LicenceServiceRequiresRestart { get; set; }

        [XmlElement(ElementName = "LicenceCode")]
        public string LicenceCode { get; set; }

        /// <summary>
        /// These paths are get-only, and XmlSerializer skips read-only properties, so none of them
        /// appear in the XML. Each is RootDirectory plus a fixed suffix, recomputed on every read.
        /// With RootDirectory "C:\AutoMail\" this gives "C:\AutoMail\Data\AutoMail
        /// Service\Process\". Without the trailing backslash it gives "C:\AutoMailData\AutoMail
        /// Service\Process\". A null RootDirectory yields just "Data\AutoMail Service\Process\", a
        /// relative path.
        /// </summary>
        public string EmailProcessDirectory => this.RootDirectory + "Data\\AutoMail Service\\Process\\";
        public string EmailRetryDirectory => this.RootDirectory + "Data\\AutoMail Service\\Retry\\";
        public string EmailFailedDirectory => this.RootDirectory + "Data\\AutoMail Service\\Failed\\";
        public string EmailCompletedDirectory => this.RootDirectory + "Data\\AutoMail Service\\Completed\\";
        /// <summary>
        /// The PDF paths sit under Data\AutoMail PDF Service. Every path ends in a backslash, so a
        /// file name can be appended directly.
        /// </summary>
        public string PdfProcessDirectory => this.RootDirectory + "Data\\AutoMail PDF Service\\Process\\";
        public string FailedPdfBatchFolder => this.RootDirectory + "Data\\AutoMail PDF Service\\Failed\\";
        public string FailedPdfJobFolder => this.RootDirectory + "Data\\AutoMail PDF Service\\FailedJob\\";
        /// <summary>
        /// The completed-batch folder is named Source and the completed-job folder CompletedPDFs,
        /// so these folder names differ from the property names.
        /// </summary>
        public string CompletedPdfBatchFolder => this.RootDirectory + "Data\\AutoMail PDF Service\\Source\\";
        public string CompletedPdfJobFolder => this.RootDirectory + "Data\\AutoMail PDF Service\\CompletedPDFs\\";
        /// <summary>
        /// The print paths sit under Data\AutoMail Print Service, and their folder names contain
        /// spaces, such as Print Watch.
        /// </summary>
        public string PrintProcessDirectory => this.RootDirectory + "Data\\AutoMail Print Service\\Process\\";
        public string PrintWatchDirectory => this.RootDirectory + "Data\\AutoMail Print Service\\Print Watch\\";
        public string PrintFailedDirectory => this.RootDirectory + "Data\\AutoMail Print Service\\Print Failed\\";
        public string PrintCompleteDirectory => this.RootDirectory + "Data\\AutoMail Print Service\\Print Complete\\";

    }
}
