using System;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Defines the possible operation types
    /// </summary>
    public enum ActionType
    {
        /// <summary>
        /// Local identification operation
        /// </summary>
        LocalIdentification = 48,
        /// <summary>
        /// On-the-fly authentication with database operation
        /// </summary>
        AuthWithDb = 37,
        /// <summary>
        /// Authentication without database operation with PIN from terminal or card
        /// </summary>
        AuthWithoutDbOnlyTerminal = 34,
        /// <summary>
        /// Authentication without database operation with PIN from terminal or card
        /// </summary>
        AuthWithoutDbOnlyCard = 42,
        /// <summary>
        /// Authentication without database operation with PIN and then fingerprints: 1 FP from terminal + 1 FP from card
        /// </summary>
        AuthWithoutDbPinThenFingerPrintsTerminal = 40,
        /// <summary>
        /// Authentication without database operation with PIN and then fingerprints: 1 FP from terminal + 1 FP from card
        /// </summary>
        AuthWithoutDbPinThenFingerPrintsCard = 46,
        /// <summary>
        /// Authentication without database operation with 1 or 2 fingerprints: 1 or 2 FP from terminal +1 or 2 FP from card
        /// </summary>
        AuthWithoutDbFingerPrintsTerminal = 36,
        /// <summary>
        /// Authentication without database operation with 1 or 2 fingerprints: 1 or 2 FP from terminal +1 or 2 FP from card
        /// </summary>
        AuthWithoutDbFingerPrintsCard = 43,
        /// <summary>
        /// Authentication without database operation with PIN + 1 FP: 1st and 2nd authentication 
        /// BIOPIN display on terminal, 3rd authentication FP on terminal 
        /// </summary>
        AuthWithoutDbPinThenBiopinTerminal = 41,
        /// <summary>
        /// Authentication without database operation with PIN + 1 FP: 1st and 2nd authentication 
        /// BIOPIN display on terminal, 3rd authentication FP on terminal 
        /// </summary>
        AuthWithoutDbPinThenBiopinCard = 47,
        /// <summary>
        /// Authentication without database operation with more than 2 fingerprints. 
        /// 1st authentication PIN with terminal, 2nd, 3rd, 4th, 5th … authentication BIOPIN on terminal 
        /// </summary>
        AuthWithoutDbPinTerminal = 39,
        /// <summary>
        /// Authentication without database operation with more than 2 fingerprints. 
        /// 1st authentication PIN with terminal, 2nd, 3rd, 4th, 5th … authentication BIOPIN on terminal 
        /// </summary>
        AuthWithoutDbPinCard = 45,
        /// <summary>
        /// Authentication without database operation with 1 or 2 fingerprints
        /// plus PIN (PIN from card) 
        /// first finger presentation: FP on the reader, PIN from card
        /// second and next finger presentation, : FP from card, PIN from the reader
        /// </summary>
        AuthWithoutDbBiopinTerminal = 38,
        /// <summary>
        /// Authentication without database operation with 1 or 2 fingerprints
        /// plus PIN (PIN from card) 
        /// first finger presentation: FP on the reader, PIN from the reader
        /// second and next finger presentation, : FP from card, PIN from a card
        /// </summary>
        AuthWithoutDbBiopinCard = 44     
    }

    /// <summary>
    /// The different desktop open/close modes for the distant session
    /// </summary>
    public enum DistantSessionMode
    {
        /// <summary>
        ///  Minidesktop
        /// </summary>
        Open = 0,
        /// <summary>
        /// Fulldesktop
        /// </summary>
        Closed = 1
    }

    /// <summary>
    /// The last key used to exit the identification process
    /// Values are used in the FunctionKey log entry field.
    /// A mask is a logical “or” bitwise operator. 
    /// f1=0x00; f2 = 0x80; f3 = 0xC0; f4 = 0x40
    /// These functions can be defined using the MSO1300E-d software.
    /// </summary>
    public enum FunctionKey
    {
        /// <summary>
        /// First function of the three-function key (top of the finger rest)
        /// </summary>
        F1 = 0x00,
        /// <summary>
        /// Second function of the two-function key (bottom of the finger rest)
        /// </summary>
        F2 = 0x80,
        /// <summary>
        /// Third function of the three-function key (top of the finger rest of the terminals)
        /// </summary>
        F3 = 0xC0,
        /// <summary>
        /// Fourth function of the single key (resides under the finger rest)
        /// </summary>
        F4 = 0x40
    }

    /// <summary>
    /// The last key used to exit the identification process
    /// </summary>
    public enum KeyboardKey
    {
        /// <summary>
        /// 0 key
        /// </summary>
        Key0 = 48,
        /// <summary>
        /// 1 key
        /// </summary>
        Key1 = 49,
        /// <summary>
        /// 2 key
        /// </summary>
        Key2 = 50,
        /// <summary>
        /// 3 key
        /// </summary>
        Key3 = 51,
        /// <summary>
        /// 4 key
        /// </summary>
        Key4 = 52,
        /// <summary>
        /// 5 key
        /// </summary>
        Key5 = 53,
        /// <summary>
        /// 6 key
        /// </summary>
        Key6 = 54,
        /// <summary>
        /// 7 key
        /// </summary>
        Key7 = 55,
        /// <summary>
        /// 8 key
        /// </summary>
        Key8 = 56,
        /// <summary>
        /// 9 key
        /// </summary>
        Key9 = 57,
        /// <summary>
        /// Dot key
        /// </summary>
        KeyDot = 67,
        /// <summary>
        /// Yellow key
        /// </summary>
        KeyYellow = 89,
        /// <summary>
        /// Green key
        /// </summary>
        KeyGreen = 71,
        /// <summary>
        /// Up arrow key
        /// </summary>
        KeyUp = 85,
        /// <summary>
        /// Down arrow key
        /// </summary>
        KeyDown = 68
    }

    /// <summary>
    /// Operations results
    /// </summary>
    public enum OperationResult
    {
        /// <summary>
        /// The operation was successful
        /// </summary>
        Success                 = 0,
        /// <summary>
        /// The operation failed
        /// </summary>
        Failure                 = 1,
        /// <summary>
        /// A timeout occurred
        /// </summary>
        Timeout                 = 25,
        /// <summary>
        /// Not on time error
        /// </summary>
        NotOnTime               = 2,
        /// <summary>
        /// An invalid finger was detected
        /// </summary>
        FalseFingerDetected     = 48,
        /// <summary>
        /// Invalid minutiae error
        /// </summary>
        InvalidMinutiae         = 18,
        /// <summary>
        /// Generic error
        /// </summary>
        GenericError            = 255
    }

    /// <summary>
    /// Base class for the MorphoAccess DeviceLogEntry types
    /// </summary>
    public abstract class LogEntry
    {
        /// <summary>
        /// Defaults to DateTime.MinValue when an entry never gets a time.
        /// </summary>
        private DateTime m_dateTime;
        /// <summary>
        /// ActionType codes are not contiguous and do not include 0, so an unset entry holds an
        /// unnamed value. Casting any device byte to the enum succeeds even when no member matches;
        /// Enum.IsDefined can detect that.
        /// </summary>
        private ActionType m_actionType;
        /// <summary>
        /// Null until assigned.
        /// </summary>
        private String m_userId;
        private TimeSpan m_operationDuration;
        private TimeSpan m_operationTimeout;
        /// <summary>
        /// Success is 0, so an entry whose result is never set reads as a success.
        /// </summary>
        private OperationResult m_operationResult;
        /// <summary>
        /// Function key values use only the top two bits (0x00, 0x40, 0x80, 0xC0), so masking a raw
        /// byte with 0xC0 before casting always yields one of the four keys. F1 is 0, so an unset
        /// field and a real F1 look the same.
        /// </summary>
        private FunctionKey m_functionKey;
        /// <summary>
        /// Digit keys 48 to 57 equal the ASCII codes of '0' to '9', so a digit character casts
        /// straight to its key. The default 0 names no key.
        /// </summary>
        private KeyboardKey m_extendedTimeAndAttendanceKey;

        /// <summary>
        /// Gets or sets the identification/authentication time
        /// </summary>
        public DateTime DateTime
        {
            get { return m_dateTime; }
            set { m_dateTime = value; }
        }

        /// <summary>
        /// Gets or sets the operation type
        /// </summary>
        public ActionType ActionType
        {
            get { return m_actionType; }
            set { m_actionType = value; }
        }

        /// <summary>
        /// Gets or sets the ID of the user who successfully presented a fingerprint
        /// </summary>
        public String UserId
        {
            get { return m_userId; }
            set { m_userId = value; }
        }

        /// <summary>
        /// Gets or sets the operation duration
        /// </summary>
        public TimeSpan OperationDuration
        {
            get { return m_operationDuration; }
            set { m_operationDuration = value; }
        }

        /// <summary>
        /// Gets or sets the time left before the timeout occurs
        /// </summary>
        public TimeSpan OperationTimeout
        {
            get { return m_operationTimeout; }
            set { m_operationTimeout = value; }
        }

        /// <summary>
        /// Gets or sets the operation result
        /// </summary>
        public OperationResult OperationResult
        {
            get { return m_operationResult; }
            set { m_operationResult = value; }
        }

        /// <summary>
        /// Gets or sets the last function key used to exit the identification process, can be invalid for certain operation types
        /// </summary>
        public FunctionKey FunctionKey
        {
            get { return m_functionKey; }
            set { m_functionKey = value; }
        }

        /// <summary>
        /// Gets or sets the extended T&A key, can be invalid if the operation types is not a T&A related one
        /// </summary>
        public KeyboardKey ExtendedTimeAndAttendanceKey
        {
            get { return m_extendedTimeAndAttendanceKey; }
            set { m_extendedTimeAndAttendanceKey = value; }
        }
    }

    /// <summary>
    /// Represent an authentication record
    /// </summary>
    public class AuthenticationRecord : LogEntry
    {
        private Int32 m_acquisitionThreshold;
        private Int32 m_matchingThreshold;
        /// <summary>
        /// Stored as received; no range is enforced for thresholds or finger number.
        /// </summary>
        private Int32 m_fingerNumber;

        /// <summary>
        /// Get or set the acquisition threshold when identification
        /// </summary>
        public Int32 AcquisitionThreshold
        {
            get { return m_acquisitionThreshold; }
            set { m_acquisitionThreshold = value; }
        }

        /// <summary>
        /// Get or set the matching threshold when identification
        /// </summary>
        public Int32 MatchingThreshold
        {
            get { return m_matchingThreshold; }
            set { m_matchingThreshold = value; }
        }

        /// <summary>
        /// Get or set the finger number used for authentication
        /// </summary>
        public Int32 FingerNumber
        {
            get { return m_fingerNumber; }
            set { m_fingerNumber = value; }
        }
    }

    /// <summary>
    /// Represent an identification record
    /// </summary>
    public class IdentificationRecord : LogEntry
    {
        private Int32 m_flashType;
        private String m_baseName;
        private Int32 m_userIndex;

        /// <summary>
        /// Get or set the type (template index) of the finger in the template list
        /// </summary>
        public Int32 FlashType
        {
            get { return m_flashType; }
            set { m_flashType = value; }
        }

        /// <summary>
        /// Get or set the database name was associated to the fingers using the database management tools
        /// </summary>
        public String BaseName
        {
            get { return m_baseName; }
            set { m_baseName = value; }
        }

        /// <summary>
        /// Get or set the index of a person/finger associated to the presented fingerprint in the database
        /// </summary>
        public Int32 UserIndex
        {
            get { return m_userIndex; }
            set { m_userIndex = value; }
        }
    }
}
