/*
 * Holds a pair of paths from the FilePathReplace settings section, read as OldPath and NewPath.
 */
using System.Text.Json.Serialization;

namespace Models.Settings
{
    public struct FilePathReplace
    {
        [JsonPropertyName("OldPath")]
        public string oldPath { get; set; }
        [JsonPropertyName("NewPath")]
        public string newPath { get; set; }
    }
}
