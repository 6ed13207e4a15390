/*
 * Builds the value field of a contactless-read command and turns the device's reply into a
 * ContactlessReadResponse. GetValueField validates the properties, then writes a one-byte action
 * code followed by block, key and timeout bytes as the action needs. BuildResponse checks the
 * command ID and the status byte at index 4, then decodes either card data or a serial number. It
 * chooses between them by the same Action that built the request, so Action must not change
 * between building and parsing.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace ALBEVO.HardwareDevices
{
	internal class ContactlessReadRequest : IlvCommandRequest
	{		
		private ContactlessReadAction m_action;
        private Int32 m_firstBlockToRead;
        private Int32 m_numberOfBlocksToRead;
        private ContactlessReadKey m_keyUsedToRead;
        private Int32 m_timeout;

        public ContactlessReadAction Action
        { 
            get{return m_action;}
            set{m_action = value;}
        }
        
        public Int32 FirstBlockToRead
        {
            get{return m_firstBlockToRead;}
            set{m_firstBlockToRead = value;}
        }

        public Int32 NumberOfBlocksToRead
        {
            get{return m_numberOfBlocksToRead;}
            set{m_numberOfBlocksToRead = value;}
        }

        public ContactlessReadKey KeyUsedToRead
        {
            get{return m_keyUsedToRead;}
            set{m_keyUsedToRead = value;}
        }

        public Int32 Timeout
        {
            get{return m_timeout;}
            set{m_timeout = value;}
        }

        /// <summary>
        /// Checks only the two data-card actions; serial-number actions skip every check, and
        /// Timeout is never range-checked.
        /// </summary>
        private void ValidateParameters()
        {
            if ((m_action == ContactlessReadAction.ReadDataCard) ||
                (m_action == ContactlessReadAction.ReadDataCardTimeout))
            {
                if ((m_firstBlockToRead < 1) || (m_firstBlockToRead > 48))
                    throw new ArgumentException(
                        "FirstBlockToRead must be between 1 and 48");
                if ((m_numberOfBlocksToRead < 1) || (m_numberOfBlocksToRead > 48))
                    throw new ArgumentException(
                        "NumberOfBlocksToRead must be between 1 and 48");
                // None is 0 and is rejected here, because the key is sent as its enum value.
                if (m_keyUsedToRead == ContactlessReadKey.None)
                    throw new ArgumentException(
                        "The key used to read must not be None");
            }
        }

        protected override void GetValueField(List<Byte> valueField, out Byte commandID)
        {
            // Runs before any byte is added, so an invalid request throws with valueField
            // untouched.
            ValidateParameters();
            commandID = (Byte)IlvCommandSet.ContactlessRead;

            if (m_action == ContactlessReadAction.ReadSerialNumber)
            {
                // Three zero bytes pad the serial-number form to the same four-byte prefix as the
                // data-card form.
                valueField.Add((Byte)0x1B);
                valueField.Add(0x00);
                valueField.Add(0x00);
                valueField.Add(0x00);
            }
            else if (m_action == ContactlessReadAction.ReadDataCard)
            {
                valueField.Add((Byte)0x1C);
                // First block 4, count 2 and key A give the bytes 0x1C, 4, 2, 2, since A casts to
                // 2.
                valueField.AddRange(CommandUtils.IntToBytes(m_firstBlockToRead, 1));
                valueField.AddRange(CommandUtils.IntToBytes(m_numberOfBlocksToRead, 1));
                valueField.AddRange(CommandUtils.IntToBytes((int)m_keyUsedToRead, 1));
            }
            else if (m_action == ContactlessReadAction.ReadSerialNumberTimeout)
            {
                valueField.Add((Byte)0x2B);
                valueField.Add(0x00);
                valueField.Add(0x00);
                valueField.Add(0x00);
                valueField.AddRange(CommandUtils.IntToBytes(m_timeout, 2));
            }
            else
            {
                //Action is "Read stored media card with timeout"
                Debug.Assert(m_action == ContactlessReadAction.ReadDataCardTimeout);
                // Any action not matched above lands here; the assert only fires in debug builds.
                valueField.Add((Byte)0x2C);
                valueField.AddRange(CommandUtils.IntToBytes(m_firstBlockToRead, 1));
                valueField.AddRange(CommandUtils.IntToBytes(m_numberOfBlocksToRead, 1));
                valueField.AddRange(CommandUtils.IntToBytes((int)m_keyUsedToRead, 1));
                valueField.AddRange(CommandUtils.IntToBytes(m_timeout, 2));
            }
        }

        /// <summary>
        /// A non-zero status byte at index 4 throws through RaiseRequestStatusException before any
        /// response is built.
        /// </summary>
        public override IlvCommandResponse BuildResponse(Byte[] reply)
        {
            //A response should be returned
			CommandUtils.CheckReplyCommandID(reply, (Byte)IlvCommandSet.ContactlessRead);
			//Check the Request status field
			if (reply[4] != 0x00)
				RaiseRequestStatusException(reply[4]);
            ContactlessReadResponse response = new ContactlessReadResponse();
            // The payload starts at index 5 and is two bytes shorter than this length, so a length
            // of 10 yields reply[5] through reply[12].
            int readInfoLength = CommandUtils.IntFromBytes(reply, 1, 2);
            if ((m_action == ContactlessReadAction.ReadDataCard) || 
                (m_action == ContactlessReadAction.ReadDataCardTimeout))
                response.CardData = CommandUtils.CopyBytes(reply, 5, readInfoLength - 2);
            else
                response.SerialNumber = CommandUtils.StringFromBytes(reply, 5, readInfoLength - 2);
            return response;
        }

        private void RaiseRequestStatusException(byte requestStatus)
        {
            // Unrecognized codes keep a null message; the method throws in every case.
            String message = null;
            if (requestStatus == 0x0B)
                message = "No card present";
            else if (requestStatus == (byte)StatusCodes.CommandParameter)
                message = "Invalid Parameters";
            throw new MorphoAccessRequestStatusException(requestStatus, message);
        }
    }
}
