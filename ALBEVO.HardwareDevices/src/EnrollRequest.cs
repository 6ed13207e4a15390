using System;
using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Takes one or two fingers at the terminal and, with SaveRecord, stores them as a record.
    /// Value field: database ID, two-byte timeout, number of fingers, save flag, then the user ID
    /// and each user data field as tagged blocks (tag, two-byte length, data). The reply is the
    /// status, then each template as a two-byte length and its bytes (length 0 for no second
    /// finger).
    /// </summary>
    internal class EnrollRequest : IlvCommandRequest
    {
        private int m_databaseID;
        private int m_numberOfFingers;

        public int DatabaseID
        {
            get { return m_databaseID; }
            set { m_databaseID = CheckDatabaseID(value); }
        }

        public int NumberOfFingers
        {
            get { return m_numberOfFingers; }
            set
            {
                if (value != 1 && value != 2)
                    throw new ArgumentException("The number of fingers must be 1 or 2");
                m_numberOfFingers = value;
            }
        }

        public int Timeout { get; set; }
        public string UserID { get; set; }
        public bool SaveRecord { get; set; }
        public string[] UserDataFields { get; set; }

        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.Enroll;
            valueField.Add((byte)m_databaseID);
            valueField.AddRange(CommandUtils.IntToBytes(Timeout, 2));
            valueField.Add((byte)m_numberOfFingers);
            valueField.Add((byte)(SaveRecord ? 1 : 0));
            AddBlock(valueField, IlvTemplateClass.IlvUserID, UserID);
            if (UserDataFields != null)
            {
                foreach (string field in UserDataFields)
                    AddBlock(valueField, IlvTemplateClass.IlvUserData, field);
            }
        }

        private static void AddBlock(List<byte> valueField, IlvTemplateClass tag, string text)
        {
            byte[] bytes = CommandUtils.StringToBytes(text);
            valueField.Add((byte)tag);
            valueField.AddRange(CommandUtils.IntToBytes(bytes.Length, 2));
            valueField.AddRange(bytes);
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.Enroll);
            EnrollResponse response = new EnrollResponse();
            int length1 = CommandUtils.IntFromBytes(reply, 4, 2);
            response.BiometricData1 = CommandUtils.CopyBytes(reply, 6, length1);
            int length2 = CommandUtils.IntFromBytes(reply, 6 + length1, 2);
            if (length2 > 0)
                response.BiometricData2 = CommandUtils.CopyBytes(reply, 8 + length1, length2);
            return response;
        }
    }

    internal class EnrollResponse : IlvCommandResponse
    {
        public byte[] BiometricData1 { get; set; }
        public byte[] BiometricData2 { get; set; }
    }
}
