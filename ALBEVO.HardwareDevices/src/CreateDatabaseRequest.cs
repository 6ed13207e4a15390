/*
 * Serializes a create-database command as one database ID byte, a zero byte, a two-byte person
 * count and the fingers-per-person byte, followed by one entry per DatabaseField. BuildResponse
 * accepts only a reply whose status byte at index 3 is zero and otherwise throws.
 */
using System;
using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
	class CreateDatabaseRequest : IlvCommandRequest 
	{
		private Int32 m_databaseID;
		private Int32 m_personNumber;
		private Int32 m_numberOfFingersPerPerson;
		private DatabaseField[] m_fields;

		public CreateDatabaseRequest() :
			base()
		{
		}
		
		public Int32 DatabaseID
		{
			get { return m_databaseID; }
			set 
			{
				// The 0-255 range matches the single byte the ID is written as in GetValueField.
				if ((value < 0) || (value > 255))
					throw new ArgumentException(
						"The database id must be a number between 0 and 255");
				m_databaseID = value; 
			}
		}

		public Int32 PersonNumber
		{
			get { return m_personNumber; }
			// Not validated; GetValueField writes it as two bytes.
			set { m_personNumber = value; }
		}

		public Int32 NumberOfFingersPerPerson
		{
			get { return m_numberOfFingersPerPerson; }
			set 
			{
				if (value != 1 && value != 2)
					throw new ArgumentException("The number of fingers per person must be 1 or 2");
				m_numberOfFingersPerPerson = value; 
			}
		}

		public DatabaseField[] Fields	
		{
			get { return m_fields; }
			set { m_fields = value; }
		}

		protected override void GetValueField(List<Byte> valueField, out Byte commandID)
		{
			commandID = (Byte)IlvCommandSet.CreateDatabase;
			valueField.Add((Byte)m_databaseID);
			valueField.Add(0x00);
			valueField.AddRange(CommandUtils.IntToBytes(m_personNumber, 2));
			valueField.Add((Byte)m_numberOfFingersPerPerson);
			// A null Fields array sends no field entries.
			if (m_fields != null)
			{
				foreach (DatabaseField field in m_fields)
				{
                    // Define the field parameters
                    valueField.Add((Byte)((field.IsPublic) ? 15 : 49));
                    // Each entry is a one-byte flag chosen by IsPublic, a two-byte length, a
                    // two-byte size, then the name bytes.
                    Byte[] fieldNameBuffer = CommandUtils.StringToBytes(field.Name);
                    // The length counts the two size bytes plus the name bytes, so a name encoding
                    // to 6 bytes gives 8.
                    valueField.AddRange(CommandUtils.IntToBytes(2 + fieldNameBuffer.Length, 2));
                    valueField.AddRange(CommandUtils.IntToBytes(field.Size, 2));
                    valueField.AddRange(fieldNameBuffer);
				}
			}
		}

		public override IlvCommandResponse BuildResponse(byte[] reply)
		{
			//There should be a response
			CommandUtils.CheckReplyCommandID(reply, (Byte)IlvCommandSet.CreateDatabase);
			//Check the Request status field
			if (reply[3] != 0x00)
				RaiseRequestStatusException(reply[3]);
			return IlvCommandResponse.Empty;
		}

		private void RaiseRequestStatusException(byte requestStatus)
		{
			String message = null;
			if (requestStatus == (byte)StatusCodes.Error)
				message = "Execution Failed";
            else if (requestStatus == (byte)StatusCodes.CommandParameter)
                message = "Invalid Parameters";
			// Only Error and CommandParameter get a message; other codes throw with a null
			// message.
			throw new MorphoAccessRequestStatusException(requestStatus, message);
		}
    }
}
