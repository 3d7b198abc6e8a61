// Reads a settings file, then prints the settings screen rows, the service folders and the JSON sent to the console.
using System;
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.Reflection;
using System.Text.Json;
using System.Xml.Serialization;
using AutoMail_Web.Shared.Models;

// Any failure, such as a missing argument, unreadable XML or a labelled property whose value is
// not a string, ends in the catch block, which prints the message and returns exit code 1. Success
// returns 0. Screen rows come only from properties that carry DisplayAttribute, and folders come
// from properties without a setter.
try
{
    Settings settings;
    using (var file = File.OpenRead(args[0]))
        settings = (Settings)new XmlSerializer(typeof(Settings)).Deserialize(file);

    var display = new SettingsDisplay();
    foreach (var property in typeof(Settings).GetProperties())
    {
        var attribute = property.GetCustomAttribute<DisplayAttribute>();
        if (attribute != null)
            display.Settings.Add(new Setting { Name = property.Name, Display = attribute.Name, Value = (string)property.GetValue(settings), Order = attribute.Order, Group = attribute.GroupName });
    }
    // List.Sort is not stable, so rows that share an Order value may print in any relative order.
    display.Settings.Sort((a, b) => a.Order.CompareTo(b.Order));
    foreach (var setting in display.Settings)
        Console.WriteLine($"{setting.Order,4} {setting.Group,-8} {setting.Display}: {setting.Value}");

    Console.WriteLine();
    // Read-only properties are printed as the service folders, and XmlSerializer skips them, so
    // they never appear in the settings file.
    foreach (var folder in typeof(Settings).GetProperties())
        if (!folder.CanWrite)
            Console.WriteLine($"{folder.Name}: {folder.GetValue(settings)}");

    Console.WriteLine();
    Console.WriteLine(JsonSerializer.Serialize(display));
    return 0;
}
catch (Exception ex)
{
    Console.WriteLine(ex.Message);
    return 1;
}
