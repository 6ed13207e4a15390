/*
 * Serializes an add-user command for the device and parses the device's reply to it. GetValueField
 * reports the command ID through its out parameter. It fills the caller's list with a database ID
 * byte, then tag, length and value entries for the first template, an optional second template,
 * the user ID and any user data fields, each length taking two bytes. BuildResponse checks the
 * reply's command ID and throws on a non-zero request status at index 3 or base status at index 4.
 * Otherwise it reads a four-byte user database index starting at index 5.
 */
using System;

namespace ALBEVO.HardwareDevices
{
    /// <summary>
    /// This command is used to add a new user (fingerprint, user ID, user fields) into a user database.
    /// </summary>
    class AddDatabaseRecordRequest : IlvCommandRequest
    {
        private int m_databaseID;
        private string m_userID;
        private byte[] m_template1;
        private byte[] m_template2;
        private string[] m_userDataFields;
        public int DatabaseID
        {
            get
            {
                return m_databaseID;
            }
            set
            {
                // Keeps the ID within one byte because GetValueField casts it to byte, so a value
                // such as 256 would otherwise be sent as 0; if never set, the field stays 0.
                if (value < 0 || value > 255)
                    throw new ArgumentException("The database id must be a number between 0 and 255");
                m_databaseID = value;
            }
        }
        public string UserID
        {
            get
            {
                return m_userID;
            }
            set
            {
                m_userID = value;
            }
        }
        public byte[] Template1
        {
            get
            {
                return m_template1;
            }
            set
            {
                m_template1 = value;
            }
        }
        public byte[] Template2
        {
            get
            {
                return m_template2;
            }
            set
            {
                m_template2 = value;
            }
        }
        public string[] UserDataFields
        {
            get
            {
                return m_userDataFields;
            }
            set
            {
                m_userDataFields = value;
            }
        }
        protected override void GetValueField(System.Collections.Generic.List<byte> valueField, out byte commandID)
        {
            commandID = (byte)IlvCommandSet.AddDatabaseRecord;
            //Database id
            valueField.Add((byte)m_databaseID);
            //Template 1 --> mandatory
            valueField.Add((byte)IlvTemplateClass.IlvIntraDG); //Intra DG for template 1
            // Template1 must be set before the request is built, because its Length is read
            // unconditionally and a null array throws here.
            valueField.AddRange(CommandUtils.IntToBytes(m_template1.Length,2));
            valueField.AddRange(m_template1);
            // A null or empty second template is left out entirely, tag included, so the device
            // then sees only one template entry.
            if (m_template2 != null && m_template2.Length > 0)
            {
                //Template 2 --> optional
                valueField.Add((byte)IlvTemplateClass.IlvIntraDG); //Intra DG for template 2
                valueField.AddRange(CommandUtils.IntToBytes(m_template2.Length,2));
                valueField.AddRange(m_template2);
            }
            //User ID --> mandatory
            valueField.Add((byte)IlvTemplateClass.IlvUserID); //UserID Tag
            byte[] userIDBytes = CommandUtils.StringToBytes(m_userID);
            valueField.AddRange(CommandUtils.IntToBytes(userIDBytes.Length, 2));
            valueField.AddRange(userIDBytes);

            if (m_userDataFields != null)
            {
                // Each field becomes its own tag, length and value entry in array order, and a
                // null or empty array adds none.
                foreach (string uField in m_userDataFields)
                {
                    valueField.Add((byte)IlvTemplateClass.IlvUserData); //User Data Tag
                    byte[] uFieldBytes = CommandUtils.StringToBytes(uField);
                    valueField.AddRange(CommandUtils.IntToBytes(uFieldBytes.Length, 2));
                    valueField.AddRange(uFieldBytes);
                }
            }
        }

        public override IlvCommandResponse BuildResponse(byte[] reply)
        {
            CommandUtils.CheckReplyCommandID(reply, (byte)IlvCommandSet.AddDatabaseRecord);

            // Index 3 holds the request status, and any non-zero value ends in an exception from
            // RaiseRequestStatusException, so the base status is read only after the request
            // succeeded.
            if (reply[3] != 0x00)
                RaiseRequestStatusException(reply[3]);
            
            byte baseStatus = reply[4];
            if (baseStatus != 0x00)
            {
                string message = ErrorCodesTable.GetErrorMessage(baseStatus);
                // For example, a base status of 10 is shown as 0x0A followed by the message from
                // the table.
                throw new MorphoAccessException(String.Format("Unexpected base status: 0x{0:X2} - {1}", baseStatus, message));
            }

            AddDatabaseRecordResponse response = new AddDatabaseRecordResponse();
            response.UserDatabaseIndex = CommandUtils.IntFromBytes(reply, 5, 4);
            return response;
        }

        /// <summary>
        /// Always throws, and codes other than Error and CommandParameter get a null message.
        /// </summary>
        private void RaiseRequestStatusException(byte requestStatus)
        {
            string message = null;
            if (requestStatus == (byte)StatusCodes.Error)
                message = "Execution Failed";
            else if (requestStatus == (byte)StatusCodes.CommandParameter)
                message = "Invalid Parameters";

            throw new MorphoAccessRequestStatusException(requestStatus, message);
        }
    }
}
