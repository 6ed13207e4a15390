/*
 * Maps device error codes to English messages through a dictionary that the static constructor
 * fills once before first use. GetErrorMessage looks a code up and, for any code with no entry,
 * returns a formatted hex string instead of throwing.
 */
using System.Collections.Generic;

namespace ALBEVO.HardwareDevices
{
	internal class ErrorCodesTable{
		
		/// <summary>
		/// Keyed by the raw error byte; each key is assigned in the static constructor and not
		/// changed afterwards.
		/// </summary>
		private static Dictionary<byte, string> m_table;
		
		/// <summary>
		/// For example, 0x9D returns its table message, while 0x01, which has no entry, returns
		/// "Unknown error code - 0x01" because X2 formats two uppercase hex digits.
		/// </summary>
		public static string GetErrorMessage(byte errorCode)
		{
			string message;
			// TryGetValue avoids the KeyNotFoundException an indexer lookup would throw on an
			// unknown code.
			if (m_table.TryGetValue(errorCode, out message))
				return message;
			else
				return string.Format("Unknown error code - 0x{0:X2}", errorCode);
		}

		/// <summary>
		/// Runs once, before GetErrorMessage first touches m_table, so the lookup never sees a null
		/// dictionary.
		/// </summary>
		static ErrorCodesTable()
		{
			m_table = new Dictionary<byte,string>();
			// Indexer assignment overwrites rather than throws, so a repeated key would keep the
			// last message.
			m_table[0xFD] = "The minutiae is not valid";
			m_table[0xFC] = "The User ID is not valid";
			m_table[0xFB] = "The user data is not valid";
			m_table[0xFA] = "No response after defined time";
			m_table[0xF9] = "The protocol used is not valid";
			m_table[0xF8] = "The person is already in this database";
			m_table[0xF7] = "The specified database doesn’t exist";
			m_table[0xF6] = "The specified database already exists";
			m_table[0xF5] = "Command received during biometric processing";
			m_table[0xF4] = "Command received while another command is running";
			m_table[0xF3] = "Flash type invalid";
			m_table[0xF2] = "Not enough memory for the creation of a database";
			m_table[0xF1] = "Administrator Mode in use.";
			m_table[0xF0] = "Invalid signature";
			m_table[0xEF] = "An error occurred while reading the card."; 
			m_table[0xEE] = "An error occurred during the execution of Serial Link Configuration."; 
			m_table[0xED] = "An error occurred during the execution of the output Wiegand/Dataclock Configuration."; 
			m_table[0xEC] = "An error occurred during the execution of Network Configuration."; 
			m_table[0xEB] = "Number of the additional field is greater than allowed or an additional field length is greater than allowed."; 
			m_table[0xEA] = "Access cannot be granted because time does not agree with time zone"; 
			m_table[0xE9] = "The required field does not exist in the database."; 
			m_table[0xE8] = "Field size or field name is invalid"; 
			m_table[0xE7] = "Security keys cannot be changed"; 
			m_table[0xE6] = "The required User ID has not been found in the database"; 
			m_table[0xE5] = "Command has been cancelled."; 
			m_table[0xE4] = "There are two templates of the same finger"; 
			m_table[0xE3] = "Presented finger does not match"; 
			m_table[0xE2] = "The required certificate does not exist"; 
			m_table[0xE1] = "Invalid security state"; 
			m_table[0xE0] = "An anti-replay error occurred"; 
			m_table[0xDF] = "Error while decoding an ASN1 object"; 
			m_table[0xDE] = "Cryptographic error"; 
			m_table[0xDD] = "Mutual authentication error"; 
			m_table[0xDB] = "False Finger Detected"; 
			m_table[0xDA] = "The finger can be too moist or the scanner is wet"; 
		    m_table[0xD9] = "All OTP parameters are not initialized"; 
			m_table[0xD8] = "No more OTP (sequence number = 0)"; 
			m_table[0xD7] = "OTP database is empty : enroll is needed"; 
			m_table[0xD6] = "No Hit (or latent or FFD)"; 
			m_table[0xD5] = "Re-enrolment not allowed"; 
		    m_table[0xD4] = "Enrolment failed (status != ILV_OK)"; 
	        m_table[0xD3] = "Identification failed (status != ILV_OK except DB errors)"; 
			m_table[0xD2] = "Pin needed for first enrolment"; 
			// The lowercase hex is the same byte value as 0xC4; case has no effect on the key.
			m_table[0xc4] = "No answer received from biometric sensor."; 
			m_table[0xBF] = "After 5 false Pin presentation, the OtpSetParameters ILV is locked."; 
			m_table[0xBE] = "After 5 failed enrolment with pin or 5 failed identification, the OTP_Enrol_User ILV is locked."; 
			m_table[0xBD] = "After 10 failed identification, the OtpGenerate ILV is locked."; 
			m_table[0xBC] = "The MSO is locked"; 
			m_table[0x9D] = "The request is not yet implemented";
		}
	}
}
