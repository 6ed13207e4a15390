using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// Lists every record's content of one public user data field. Value field: database ID and
    /// field index. The reply is the status, a two-byte count, then per record its four-byte
    /// index, a two-byte length and the content.
    /// </summary>
    internal class GetPublicFieldsRequest : IlvCommandRequest
    {
        private int m_databaseID;

        public int DatabaseID
        {
            get { return m_databaseID; }
            set { m_databaseID = CheckDatabaseID(value); }
        }

        public int FieldIndex { get; set; }

        protected override void GetValueField(List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.GetPublicFields;
            valueField.Add((byte)m_databaseID);
            valueField.Add((byte)FieldIndex);
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CheckReply(reply, IlvCommandSet.GetPublicFields);
            FieldContent[] fields = new FieldContent[CommandUtils.IntFromBytes(reply, 4, 2)];
            int offset = 6;
            for (int i = 0; i < fields.Length; i++)
            {
                fields[i] = new FieldContent();
                fields[i].UserDatabaseIndex = CommandUtils.IntFromBytes(reply, offset, 4);
                int length = CommandUtils.IntFromBytes(reply, offset + 4, 2);
                fields[i].Content = CommandUtils.StringFromBytes(reply, offset + 6, length);
                offset += 6 + length;
            }
            GetPublicFieldsResponse response = new GetPublicFieldsResponse();
            response.Fields = fields;
            return response;
        }
    }
}
