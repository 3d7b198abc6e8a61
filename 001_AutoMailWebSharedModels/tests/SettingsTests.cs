/*
 * Checks the Settings model against the three uses the program makes of it: element names in the
 * XML settings file, read-only folder paths built from RootDirectory, and the DisplayAttribute
 * labels that drive the settings screen. Each test uses only the type and reflection, with no file
 * or console involved.
 */
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Serialization;
using AutoMail_Web.Shared.Models;
using Xunit;

public class SettingsTests
{
    [Fact]
    public void SettingsFileRoundTripsUnderItsElementNames()
    {
        var serializer = new XmlSerializer(typeof(Settings));
        // XmlSerializer ignores unknown elements, so a renamed property would fail here as a null
        // value rather than an exception.
        var settings = (Settings)serializer.Deserialize(new StringReader(
            "<Settings><EmailFrom>a@example.com</EmailFrom><SMTPServer>mail.example.com</SMTPServer></Settings>"));
        Assert.Equal("a@example.com", settings.EmailFrom);
        Assert.Equal("mail.example.com", settings.SMTPServer);

        var written = new StringWriter();
        serializer.Serialize(written, settings);
        // The trailing space allows for the namespace attributes that XmlSerializer writes on the
        // root element by default.
        Assert.Contains("<Settings ", written.ToString());
        Assert.Contains("<EmailFrom>a@example.com</EmailFrom>", written.ToString());
        Assert.Contains("<SMTPServer>mail.example.com</SMTPServer>", written.ToString());
    }

    [Fact]
    public void FoldersComeFromRootDirectory()
    {
        // The root ends in a backslash, as every expected path does. The PDF batch folders map to
        // Failed and Source, and the job folders map to FailedJob and CompletedPDFs.
        var settings = new Settings { RootDirectory = @"C:\AutoMail\" };
        Assert.Equal(@"C:\AutoMail\Data\AutoMail Service\Process\", settings.EmailProcessDirectory);
        Assert.Equal(@"C:\AutoMail\Data\AutoMail Service\Failed\", settings.EmailFailedDirectory);
        Assert.Equal(@"C:\AutoMail\Data\AutoMail Service\Completed\", settings.EmailCompletedDirectory);
        Assert.Equal(@"C:\AutoMail\Data\AutoMail PDF Service\Process\", settings.PdfProcessDirectory);
        Assert.Equal(@"C:\AutoMail\Data\AutoMail PDF Service\Failed\", settings.FailedPdfBatchFolder);
        Assert.Equal(@"C:\AutoMail\Data\AutoMail PDF Service\FailedJob\", settings.FailedPdfJobFolder);
        Assert.Equal(@"C:\AutoMail\Data\AutoMail PDF Service\Source\", settings.CompletedPdfBatchFolder);
        Assert.Equal(@"C:\AutoMail\Data\AutoMail PDF Service\CompletedPDFs\", settings.CompletedPdfJobFolder);
        Assert.Equal(@"C:\AutoMail\Data\AutoMail Print Service\Process\", settings.PrintProcessDirectory);
        Assert.Equal(@"C:\AutoMail\Data\AutoMail Print Service\Print Failed\", settings.PrintFailedDirectory);
        Assert.Equal(@"C:\AutoMail\Data\AutoMail Print Service\Print Complete\", settings.PrintCompleteDirectory);
    }

    [Fact]
    public void SettingsScreenListsLabelledPropertiesInOrder()
    {
        // Uses the same filter as the program, but OrderBy is stable where List.Sort is not.
        var labelled = typeof(Settings).GetProperties()
            .Select(property => (property.Name, Attribute: property.GetCustomAttribute<DisplayAttribute>()))
            .Where(row => row.Attribute != null)
            .OrderBy(row => row.Attribute.Order)
            .ToList();
        var labels = labelled.Select(row => row.Attribute.Name).ToList();
        Assert.Equal("Email from address", labels[0]);
        // Left margin, Free text and Root directory must be adjacent, in that order.
        Assert.Equal(labels.IndexOf("Left margin") + 1, labels.IndexOf("Free text"));
        Assert.Equal(labels.IndexOf("Free text") + 1, labels.IndexOf("Root directory"));
        // These two are read from the file but kept off the settings screen because they have no
        // DisplayAttribute.
        Assert.DoesNotContain(labelled, row => row.Name is "SMTPServer" or "SleepBeforeProcessingFile");
    }
}
