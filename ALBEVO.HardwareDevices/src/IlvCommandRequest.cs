using System;
using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Base of every command. A request frame is the command ID byte, a two-byte length and the
    /// value field that the derived class writes.
    /// </summary>
    internal abstract class IlvCommandRequest
    {
        public byte[] BuildRequest()
        {
            List<byte> valueField = new List<byte>();
            byte commandID;
            GetValueField(valueField, out commandID);
            List<byte> frame = new List<byte>();
            frame.Add(commandID);
            frame.AddRange(CommandUtils.IntToBytes(valueField.Count, 2));
            frame.AddRange(valueField);
            return frame.ToArray();
        }

        protected abstract void GetValueField(List<byte> valueField, out byte commandID);

        public abstract IlvCommandResponse BuildResponse(byte[] reply);

        /// <summary>
        /// A database ID is written as a single byte, so it must be 0..255.
        /// </summary>
        protected static int CheckDatabaseID(int value)
        {
            if (value < 0 || value > 255)
                throw new ArgumentException("The database id must be a number between 0 and 255");
            return value;
        }

        /// <summary>
        /// Checks the reply's command ID and the request status at reply[3], as most replies
        /// carry it.
        /// </summary>
        protected static void CheckReply(byte[] reply, IlvCommandSet command)
        {
            CommandUtils.CheckReplyCommandID(reply, (byte)command);
            if (reply[3] == 0x00)
                return;
            string message = null;
            if (reply[3] == (byte)StatusCodes.Error)
                message = "Execution Failed";
            else if (reply[3] == (byte)StatusCodes.CommandParameter)
                message = "Invalid Parameters";
            throw new MorphoAccessRequestStatusException(reply[3], message);
        }
    }

    /// <summary>
    /// A parsed reply. Commands whose reply carries no data answer Empty.
    /// </summary>
    internal class IlvCommandResponse
    {
        public static readonly IlvCommandResponse Empty = new IlvCommandResponse();
    }

    /// <summary>
    /// Command IDs, the first byte of every frame.
    /// </summary>
    internal enum IlvCommandSet : byte
    {
        GetVersion = 5,
        Ping = 8,
        Identify = 33,
        Enroll = 34,
        FindUserBase = 35,
        GetPublicFields = 36,
        EraseAllRecords = 37,
        EraseAllDatabases = 38,
        CreateDatabase = 48,
        AddDatabaseRecord = 53,
        RemoveDatabaseRecord = 54,
        ReadFromKeyboard = 64,
        SetConfiguration = 65,
        GetConfiguration = 66,
        SetDistantSession = 80,
        GetLogStatus = 81,
        GetLog = 82,
        EraseLog = 83,
        ContactlessRead = 87,
        SetContactlessKeys = 88
    }

    /// <summary>
    /// Request status codes.
    /// </summary>
    internal enum StatusCodes : byte
    {
        Ok = 0x00,
        Error = 0xFF,
        CommandParameter = 0xFE
    }

    /// <summary>
    /// Tags of the blocks in a record.
    /// </summary>
    internal enum IlvTemplateClass : byte
    {
        IlvIntraDG = 2,
        IlvUserID = 4,
        IlvUserData = 5
    }

    /// <summary>
    /// Values of the log state bytes in a GetLogStatus reply.
    /// </summary>
    internal enum LogStates : byte
    {
        Enabled = 1,
        Corrupted = 2
    }

    /// <summary>
    /// A terminal's reply could not be used.
    /// </summary>
    public class MorphoAccessException : Exception
    {
        public MorphoAccessException(string message)
            : base(message)
        {
        }
    }

    /// <summary>
    /// A terminal answered with a non-zero request status.
    /// </summary>
    public class MorphoAccessRequestStatusException : MorphoAccessException
    {
        private byte m_requestStatus;

        public MorphoAccessRequestStatusException(byte requestStatus, string message)
            : base(message ?? String.Format("Request status 0x{0:X2}", requestStatus))
        {
            m_requestStatus = requestStatus;
        }

        public byte RequestStatus
        {
            get { return m_requestStatus; }
        }
    }

    /// <summary>
    /// Byte helpers shared by the requests. Numbers are little-endian; text is Latin-1.
    /// </summary>
    internal static class CommandUtils
    {
        private static readonly System.Text.Encoding s_encoding = System.Text.Encoding.GetEncoding("iso-8859-1");

        public static void CheckReplyCommandID(byte[] reply, byte commandID)
        {
            if (reply == null || reply.Length < 4)
                throw new MorphoAccessException("The reply is too short");
            if (reply[0] != commandID)
                throw new MorphoAccessException(String.Format("Reply to command 0x{0:X2} received while 0x{1:X2} was expected", reply[0], commandID));
        }

        public static byte[] IntToBytes(int value, int size)
        {
            byte[] bytes = new byte[size];
            for (int i = 0; i < size; i++)
                bytes[i] = (byte)(value >> (8 * i));
            return bytes;
        }

        public static int IntFromBytes(byte[] data, int offset, int size)
        {
            int value = 0;
            for (int i = size - 1; i >= 0; i--)
                value = (value << 8) | data[offset + i];
            return value;
        }

        public static byte[] StringToBytes(string text)
        {
            return s_encoding.GetBytes(text ?? "");
        }

        /// <summary>
        /// Reads length bytes of text; the NUL bytes that pad a fixed-size field are dropped.
        /// </summary>
        public static string StringFromBytes(byte[] data, int offset, int length)
        {
            return s_encoding.GetString(data, offset, length).TrimEnd('\0');
        }

        public static byte[] CopyBytes(byte[] data, int offset, int length)
        {
            byte[] copy = new byte[length];
            Array.Copy(data, offset, copy, 0, length);
            return copy;
        }
    }
}
