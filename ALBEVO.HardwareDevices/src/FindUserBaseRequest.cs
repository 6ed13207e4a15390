using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Finds the first record, from StartRecordOffset on, whose user data field FieldIndex holds
    /// DataToFind. Value field: database ID, four-byte start offset, field index, then the text.
    /// The reply is the status, then the record's four-byte index.
    /// </summary>
    internal class FindUserBaseRequest : IlvCommandRequest
    {
        private int m_databaseID;

        public int DatabaseID
        {
            get { return m_databaseID; }
            set { m_databaseID = CheckDatabaseID(value); }
        }

        public int StartRecordOffset { get; set; }
        public int FieldIndex { get; set; }
        public string DataToFind { get; set; }

        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.FindUserBase;
            valueField.Add((byte)m_databaseID);
            valueField.AddRange(CommandUtils.IntToBytes(StartRecordOffset, 4));
            valueField.Add((byte)FieldIndex);
            valueField.AddRange(CommandUtils.StringToBytes(DataToFind));
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.FindUserBase);
            FindUserBaseResponse response = new FindUserBaseResponse();
            response.RecordIndex = CommandUtils.IntFromBytes(reply, 4, 4);
            return response;
        }
    }

    internal class FindUserBaseResponse : IlvCommandResponse
    {
        public int RecordIndex { get; set; }
    }
}
