/*
 * Per-terminal outcome types for commands sent to several terminals. The base class holds the
 * terminal's address and an exception, and each subclass adds the data its command returns. Every
 * subclass constructor passes the address and exception to the base, so a result can be built
 * already failed. Exception can also be set after construction, and data properties stay at their
 * defaults unless set.
 */
using System;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// One terminal's outcome of a command sent to several terminals. Exception is null on
    /// success.
    /// </summary>
    public class CommandResult
    {
        private DeviceAddress m_deviceAddress;
        private Exception m_exception;

        /// <summary>
        /// This constructor leaves Exception null, which marks the result as a success.
        /// </summary>
        public CommandResult(DeviceAddress deviceAddress)
        {
            m_deviceAddress = deviceAddress;
        }

        public CommandResult(DeviceAddress deviceAddress, Exception ex)
            : this(deviceAddress)
        {
            m_exception = ex;
        }

        public DeviceAddress DeviceAddress
        {
            get { return m_deviceAddress; }
        }

        /// <summary>
        /// A null value means the terminal's command succeeded; when it is set, the subclass's data
        /// properties should not be relied on.
        /// </summary>
        public Exception Exception
        {
            get { return m_exception; }
            set { m_exception = value; }
        }
    }

    public class GetConfigurationResult : CommandResult
    {
        public GetConfigurationResult(DeviceAddress deviceAddress, Exception ex) : base(deviceAddress, ex) { }
        public MorphoAccessConfiguration Configuration { get; set; }
    }

    public class ReadFromKeyboardResult : CommandResult
    {
        public ReadFromKeyboardResult(DeviceAddress deviceAddress, Exception ex) : base(deviceAddress, ex) { }
        public string InputContent { get; set; }
    }

    public class AddDatabaseRecordResult : CommandResult
    {
        public AddDatabaseRecordResult(DeviceAddress deviceAddress, Exception ex) : base(deviceAddress, ex) { }
        public int UserDatabaseIndex { get; set; }
    }

    public class FindUserBaseResult : CommandResult
    {
        public FindUserBaseResult(DeviceAddress deviceAddress, Exception ex) : base(deviceAddress, ex) { }
        public int RecordIndex { get; set; }
    }

    public class IdentifyResult : CommandResult
    {
        public IdentifyResult(DeviceAddress deviceAddress, Exception ex) : base(deviceAddress, ex) { }
        public int UserDatabaseIndex { get; set; }
        public string UserID { get; set; }
    }

    public class GetVersionResult : CommandResult
    {
        public GetVersionResult(DeviceAddress deviceAddress, Exception ex) : base(deviceAddress, ex) { }
        public MorphoAccessVersion Version { get; set; }
    }

    public class GetPublicFieldsResult : CommandResult
    {
        public GetPublicFieldsResult(DeviceAddress deviceAddress, Exception ex) : base(deviceAddress, ex) { }
        public FieldContent[] Fields { get; set; }
    }

    /// <summary>
    /// CardData and SerialNumber have the same names and types as those on ContactlessReadResponse.
    /// </summary>
    public class ContactlessReadResult : CommandResult
    {
        public ContactlessReadResult(DeviceAddress deviceAddress, Exception ex) : base(deviceAddress, ex) { }
        public byte[] CardData { get; set; }
        public string SerialNumber { get; set; }
    }
}
