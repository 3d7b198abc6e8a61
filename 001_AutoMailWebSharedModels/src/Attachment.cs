/*
 * Plain data holder pairing an attachment's name with its path.
 */
namespace AutoMail_Web.Shared.Models
{
    public class Attachment
    {
        public string Name { get; set; }
        public string Path { get; set; }
    }
}
