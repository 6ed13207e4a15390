using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// A terminal's configuration: named parameters and their values.
    /// </summary>
    public class MorphoAccessConfiguration
    {
        private Dictionary<string, string> m_parameters = new Dictionary<string, string>();

        public Dictionary<string, string> Parameters
        {
            get { return m_parameters; }
        }
    }

    /// <summary>
    /// What a terminal says of itself.
    /// </summary>
    public class MorphoAccessVersion
    {
        public string ProductName { get; set; }
        public string SoftwareVersion { get; set; }

        public override string ToString()
        {
            return ProductName + " " + SoftwareVersion;
        }
    }

    /// <summary>
    /// The content of one record's public field.
    /// </summary>
    public class FieldContent
    {
        public int UserDatabaseIndex { get; set; }
        public string Content { get; set; }
    }

    /// <summary>
    /// A user data field of a database: its name, its size in bytes and whether it can be read
    /// back with GetPublicFields.
    /// </summary>
    public class DatabaseField
    {
        public DatabaseField(string name, int size, bool isPublic)
        {
            Name = name;
            Size = size;
            IsPublic = isPublic;
        }

        public string Name { get; set; }
        public int Size { get; set; }
        public bool IsPublic { get; set; }
    }

    /// <summary>
    /// The state of a terminal's log: CurrentLine lines are written, each LineSize bytes long.
    /// </summary>
    public class LogStatus
    {
        public bool LogEnabled { get; set; }
        public int CurrentLine { get; set; }
        public int MaxNumberOfLines { get; set; }
        public int LineSize { get; set; }
        public bool IsCorrupted { get; set; }
        public int Version { get; set; }
    }
}
