/*
 * Serializes a set-contactless-keys command as a mode byte of zero, a one-byte sector number and
 * exactly twelve key bytes, fourteen bytes in all. The status byte at index 3 of the reply must be
 * zero.
 */
using System;
using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
	internal class SetContactlessKeysRequest : IlvCommandRequest
	{
		private Int32 m_sectorNumber;
		private Byte[] m_keys;

		public Int32 SectorNumber
		{
			get { return m_sectorNumber; }
			set 
			{
                // The 0-39 range fits the single byte written in GetValueField.
                if ((value < 0) || (value > 39))
                    throw new ArgumentException(
                        "Sector number must be a value between 0 and 39");
                m_sectorNumber = value; 
			}
		}

		public Byte[] Keys
		{
			get { return m_keys; }
			set 
			{
                // A null value throws NullReferenceException here rather than ArgumentException.
                if (value.Length != 12)
                    throw new ArgumentException("The keys array's length  must be 12");
                m_keys = value;			
			}
		}

		protected override void GetValueField(List<Byte> valueField, out Byte commandID)
		{
            commandID = (Byte)IlvCommandSet.SetContactlessKeys;
            //Mode = Write input keys
            valueField.Add(0x00);
            valueField.AddRange(CommandUtils.IntToBytes(m_sectorNumber, 1));
            // Keys must be set before serialization, since List.AddRange throws
            // ArgumentNullException on null.
            valueField.AddRange(Keys);
		}

		public override IlvCommandResponse BuildResponse(Byte[] reply)
		{
			//A response should be returned
			CommandUtils.CheckReplyCommandID(reply, (Byte)IlvCommandSet.SetContactlessKeys);
			//Check the Request status field
			if (reply[3] != 0x00)
				RaiseRequestStatusException(reply[3]);
			return IlvCommandResponse.Empty;
		}

		private void RaiseRequestStatusException(byte requestStatus)
		{
			String message = null;
			if (requestStatus == (byte)StatusCodes.Error)
				message = "Execution failed";
			else if (requestStatus == (byte)StatusCodes.CommandParameter)
				message = "Invalid Parameters";
			else if (requestStatus == 0xFA)
				message = "Timeout";
			// Beyond Error and CommandParameter, 0xFA gets a Timeout message; any other code
			// throws with a null message.
			throw new MorphoAccessRequestStatusException(requestStatus, message);
		}
	}
}
