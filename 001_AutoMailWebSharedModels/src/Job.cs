/*
 * Plain data record for one processed job: time, id, name, file name and any error text.
 */
using System;

namespace AutoMail_Web.Shared.Models
{
    public class Job
    {
        public DateTime Processed { get; set; }
        public int Id { get; set; }
        public string Name { get; set; }
        public string Filename { get; set; }
        public string Error { get; set; }
    }
}
