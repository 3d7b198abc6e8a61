/*
 * Plain data record for one email: addresses, body, script text, error text and a list of
 * attachments. Attachments has no initialiser and stays null until assigned.
 */
using System;
using System.Collections.Generic;

namespace AutoMail_Web.Shared.Models
{
    public class Email
    {
        public DateTime Sent { get; set; }
        public string Subject { get; set; }
        public string Recipient { get; set; }
        public string Cc { get; set; }
        public string Bcc { get; set; }
        public int Id { get; set; }
        public string Filename { get; set; }
        public string From { get; set; }
        /// <summary>
        /// Each entry is an Attachment, a name and path pair.
        /// </summary>
        public List<Attachment> Attachments { get; set; }
        public string Body { get; set; }
        public string Error { get; set; }
        public string Script {  get; set; }
    }
}
