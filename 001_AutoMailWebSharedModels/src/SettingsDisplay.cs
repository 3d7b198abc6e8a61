/*
 * Holds a list of Setting rows together with a message and version text. Each row pairs a name and
 * value with a label, a sort order and a group.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace AutoMail_Web.Shared.Models
{
    public class SettingsDisplay
    {
        /// <summary>
        /// Starts as an empty list rather than null, so entries can be added straight after
        /// construction.
        /// </summary>
        public List<Setting> Settings { get; set; } = new List<Setting>();
        public string Message { get; set; }
        public string AutoMailWebVersion { get; set; }
    }

    public class Setting
    {
        public string Name { get; set; }
        public string Display { get; set; }
        public string Value { get; set; }
        public int Order { get; set; }
        public string Group { get; set; }
    }
}
