/*
 * Serializes a remove-record command that selects the record either by user ID string or by
 * database index, depending on UseUserID. A zero status byte at index 3 of the reply counts as
 * success.
 */
using System;
using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
	class RemoveDatabaseRecordRequest : IlvCommandRequest
	{
		private Int32 m_databaseID;
		private String m_userID;
		private Int32 m_userDBIndex;
		private bool m_useUserID;

		public RemoveDatabaseRecordRequest() :
			base()
		{
			// Removal by user ID is the default; UserDatabaseIndex is ignored until UseUserID is
			// set to false.
			m_useUserID = true;
		}
		
		public Int32 DatabaseID
		{
			get { return m_databaseID; }
			set 
			{
				// The ID is sent as a single byte, hence the 0-255 range.
				if ((value < 0) || (value > 255))
					throw new ArgumentException(
                        "The database id must be a number between 0 and 255");
				m_databaseID = value; 
			}
		}

		public String UserID
		{
			get { return m_userID; }
			set { m_userID = value; }
		}

		public Int32 UserDatabaseIndex
		{
			get { return m_userDBIndex; }
			set { m_userDBIndex = value; }
		}

		public bool UseUserID
		{
			get { return m_useUserID; }
			set { m_useUserID = value; }
		}

		protected override void GetValueField(List<Byte> valueField, out Byte commandID)
		{
			commandID = (Byte)IlvCommandSet.RemoveDatabaseRecord;
			valueField.Add((Byte)m_databaseID);
            if (m_useUserID)
            {
                valueField.Add((Byte)IlvTemplateClass.IlvUserID);
                // A user ID whose bytes number 5 gets a length field of 5 ahead of them.
                Byte[] userIDBuffer = CommandUtils.StringToBytes(m_userID);
                valueField.AddRange(CommandUtils.IntToBytes(userIDBuffer.Length, 2));
                valueField.AddRange(userIDBuffer);
            }
            else
            {
                // Index form: a fixed tag byte, a two-byte length fixed at 4, then the index as
                // four bytes; UserID is not sent.
                valueField.Add((Byte)54);
                valueField.AddRange(CommandUtils.IntToBytes(4, 2));
                valueField.AddRange(CommandUtils.IntToBytes(m_userDBIndex, 4));
            }
		}

		public override IlvCommandResponse BuildResponse(Byte[] reply)
		{
			//There should be a response
			CommandUtils.CheckReplyCommandID(reply, (Byte)IlvCommandSet.RemoveDatabaseRecord);
			//Check the Request status field
			if (reply[3] != 0x00)
				RaiseRequestStatusException(reply[3]);
			//No data in the reply
			return IlvCommandResponse.Empty;
		}

		private void RaiseRequestStatusException(byte requestStatus)
		{
			String message = null;
			if (requestStatus == (byte)StatusCodes.Error)
				message = "Execution Failed";
			else if (requestStatus == (byte)StatusCodes.CommandParameter)
				message = "Invalid Parameters";
			// Only Error and CommandParameter get a message; any other non-zero status throws with
			// a null message.
			throw new MorphoAccessRequestStatusException(requestStatus, message);
		}
	}
}
