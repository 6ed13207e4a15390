/*
 * Text encryption helpers behind a static login flag: Login sets LogedIn only when the SimpleCrypt
 * form of the password matches a stored string, and until then ENCRYPT, DECRYPT, SimpleCrypt and
 * the TR2K pair return an empty string. ENCRYPT and DECRYPT run TripleDES over UTF-8 text with
 * Base64 ciphertext; SimpleCrypt flips each character across code 128; the TR2K pair shift
 * character codes by a number derived from a key and pack their digits two per character. Errors
 * inside their try blocks also come back empty.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace ObvoTra
{
	public class Seguranca
	{
		/// <summary>
		/// SimpleCrypt answers empty while the flag is false, so the flag is raised first to let
		/// the password pass through it; a mismatch lowers it again, even after an earlier
		/// successful Login.
		/// </summary>
		public static void Login(string Pass)
		{
			Seguranca.LogedIn = true;
			Pass = Seguranca.SimpleCrypt(Pass);
			if (Operators.CompareString(Pass, "LOGIN_SECRET_PLACEHOLDER", false) != 0)
			{
				Seguranca.LogedIn = false;
			}
		}

		public static string ENCRYPT(string sInputVal)
		{
			string result;
			if (!Seguranca.LogedIn)
			{
				result = "";
			}
			else
			{
				// The key is rebuilt each call as the MD5 hash of the UTF-8 SimpleCrypt form of
				// cryptoKey, 16 bytes; with the fixed IV, equal texts encrypt to equal strings.
				string simpleCrypt = Seguranca.SimpleCrypt(Seguranca.cryptoKey);
				TripleDESCryptoServiceProvider tripleDESCryptoServiceProvider = new TripleDESCryptoServiceProvider();
				MD5CryptoServiceProvider md5CryptoServiceProvider = new MD5CryptoServiceProvider();
				try
				{
					byte[] bytes = Encoding.UTF8.GetBytes(sInputVal);
					tripleDESCryptoServiceProvider.Key = md5CryptoServiceProvider.ComputeHash(Encoding.UTF8.GetBytes(simpleCrypt));
					tripleDESCryptoServiceProvider.IV = Seguranca.lbtVector;
					// Default CBC mode with PKCS7 padding rounds up to whole 8-byte blocks: 5
					// bytes of text give 8 bytes and 12 Base64 characters, and an empty text still
					// gives one block.
					result = Convert.ToBase64String(tripleDESCryptoServiceProvider.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length));
				}
				catch (Exception)
				{
					result = string.Empty;
				}
				finally
				{
					tripleDESCryptoServiceProvider.Clear();
					md5CryptoServiceProvider.Clear();
				}
			}
			return result;
		}

		public static string DECRYPT(string sQueryString)
		{
			string result;
			if (!Seguranca.LogedIn)
			{
				result = "";
			}
			else
			{
				string simpleCrypt = Seguranca.SimpleCrypt(Seguranca.cryptoKey);
				TripleDESCryptoServiceProvider tripleDESCryptoServiceProvider = new TripleDESCryptoServiceProvider();
				MD5CryptoServiceProvider md5CryptoServiceProvider = new MD5CryptoServiceProvider();
				try
				{
					// Text that is not Base64, or ciphertext whose padding fails under this key,
					// throws and comes back empty.
					byte[] bytes = Convert.FromBase64String(sQueryString);
					tripleDESCryptoServiceProvider.Key = md5CryptoServiceProvider.ComputeHash(Encoding.UTF8.GetBytes(simpleCrypt));
					tripleDESCryptoServiceProvider.IV = Seguranca.lbtVector;
					result = Encoding.UTF8.GetString(tripleDESCryptoServiceProvider.CreateDecryptor().TransformFinalBlock(bytes, 0, bytes.Length));
				}
				catch (Exception)
				{
					result = string.Empty;
				}
				finally
				{
					tripleDESCryptoServiceProvider.Clear();
					md5CryptoServiceProvider.Clear();
				}
			}
			return result;
		}

		/// <summary>
		/// Codes below 128 gain 128 and codes above lose 128, so 'A' (65) becomes character 193 and
		/// back again: running it twice restores the text. An empty text comes back unchanged.
		/// </summary>
		public static string SimpleCrypt(string Text)
		{
			string result;
			if (!Seguranca.LogedIn)
			{
				result = "";
			}
			else
			{
				string code = null;
				for (int i = 1; i <= Strings.Len(Text); i++)
				{
					if (Strings.Asc(Strings.Mid(Text, i, 1)) < 128)
					{
						code = Conversions.ToString(Strings.Asc(Strings.Mid(Text, i, 1)) + 128);
					}
					else if (Strings.Asc(Strings.Mid(Text, i, 1)) > 128)
					{
						code = Conversions.ToString(Strings.Asc(Strings.Mid(Text, i, 1)) - 128);
					}
					StringType.MidStmtStr(ref Text, i, 1, Conversions.ToString(Strings.Chr(Conversions.ToInteger(code))));
				}
				result = Text;
			}
			return result;
		}

		public static string TR2KEncrypt(string Plain, string sEncKey)
		{
			string result;
			if (!Seguranca.LogedIn)
			{
				result = "";
			}
			else
			{
				string codes = "";
				try
				{
					if (Operators.CompareString(sEncKey, "", false) == 0)
					{
						// TR2KDecrypt falls back to the same default, so both sides derive the
						// same shift.
						sEncKey = "TR2000";
					}
					object[] keyCodes = new object[checked(sEncKey.Length + 1)];
					long shift = 0L;
					checked
					{
						// shift starts at the first key code; each later code goes through four
						// checks in order, each seeing the shift the one before left. For TR2000
						// (84, 82, 50, 48, 48, 48) it goes 84, 2, 2, 2, 98, 98.
						for (int i = 1; i <= sEncKey.Length; i++)
						{
							string character = Strings.Mid(sEncKey, i, 1);
							keyCodes[i] = Strings.Asc(character);
							if (i == 1)
							{
								shift = Conversions.ToLong(keyCodes[i]);
							}
							else
							{
								// The two subtraction checks are alike, so at the sixth character
								// of TR2000, 98 drops to 50 and then 2, and the add checks raise
								// it to 50 and then 98.
								if (Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(Operators.SubtractObject(shift, keyCodes[i]), 0, false)), Operators.CompareObjectLessEqual(keyCodes[i], keyCodes[i - 1], false))))
								{
									shift = Conversions.ToLong(Operators.SubtractObject(shift, keyCodes[i]));
								}
								if (Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(Operators.SubtractObject(shift, keyCodes[i]), 0, false)), Operators.CompareObjectLessEqual(keyCodes[i], keyCodes[i - 1], false))))
								{
									shift = Conversions.ToLong(Operators.SubtractObject(shift, keyCodes[i]));
								}
								if (Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(keyCodes[i], shift, false)), Operators.CompareObjectGreaterEqual(keyCodes[i], keyCodes[i - 1], false))))
								{
									shift = Conversions.ToLong(Operators.AddObject(shift, keyCodes[i]));
								}
								if (Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectLess(keyCodes[i], shift, false)), Operators.CompareObjectGreaterEqual(keyCodes[i], keyCodes[i - 1], false))))
								{
									shift = Conversions.ToLong(Operators.AddObject(shift, keyCodes[i]));
								}
							}
						}
						// Each character becomes code plus shift, padded to three digits, which
						// decryption reads back in threes; this holds only for sums from 10 to
						// 999. With shift 98, 'T' (84) gives 182.
						for (int i = 1; i <= Plain.Length; i++)
						{
							string character = Strings.Mid(Plain, i, 1);
							int code = (int)(Strings.Asc(character) + shift);
							if (code >= 100)
							{
								codes = codes + Conversions.ToString(Strings.Asc(character) + shift) + " ";
							}
							if (code <= 99)
							{
								codes = codes + "0" + Conversions.ToString(Strings.Asc(character) + shift) + " ";
							}
						}
						string digits = codes.Replace(" ", "");
						int pair = Conversions.ToInteger(Strings.Mid(digits, 1, 2));
						string encryptedCharacter = Conversions.ToString(Strings.Chr(pair + 100));
						string encrypted = encryptedCharacter;
						// Digits are repacked in pairs as characters at pair plus 100, an odd last
						// digit alone: 'T' gives 18 and 2, 'vf'; 'Ti' (182203) gives 18, 22 and
						// 03, 'vzg', the 03 losing its 0 when TR2KDecrypt reads it back.
						for (int i = 3; i <= Strings.Len(digits); i += 2)
						{
							pair = Conversions.ToInteger(Strings.Mid(digits, i, 2));
							encryptedCharacter = Conversions.ToString(Strings.Chr(pair + 100));
							if (i == Strings.Len(digits))
							{
								encrypted += encryptedCharacter;
							}
							else
							{
								// A pair that reads as negative empties the whole result.
								if (Operators.CompareString(Strings.Left(Conversion.Str(pair).Replace(" ", ""), 1), "-", false) == 0)
								{
									return string.Empty;
								}
								encrypted += encryptedCharacter;
							}
						}
						result = Strings.Replace(Strings.Trim(encrypted), "'", "£§£", 1, -1, CompareMethod.Binary);
					}
				}
				catch (Exception)
				{
					result = string.Empty;
				}
			}
			return result;
		}

		public static string TR2KDecrypt(string Encrypted, string sEncKey)
		{
			string result;
			if (!Seguranca.LogedIn)
			{
				result = "";
			}
			else
			{
				long shift = 0L;
				try
				{
					if (Operators.CompareString(sEncKey, "", false) == 0)
					{
						sEncKey = "TR2000";
					}
					object[] keyCodes = new object[checked(Strings.Len(sEncKey) + 1)];
					string number = "";
					long value = 0L;
					long code = 0L;
					string plain = "";
					string groups = "";
					string digits = "";
					checked
					{
						for (int i = 1; i <= Strings.Len(sEncKey); i++)
						{
							string character = Strings.Mid(sEncKey, i, 1);
							keyCodes[i] = Strings.Asc(character);
							if (i == 1)
							{
								shift = Conversions.ToLong(keyCodes[i]);
							}
							else
							{
								if (Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(Operators.SubtractObject(shift, keyCodes[i]), 0, false)), Operators.CompareObjectLessEqual(keyCodes[i], keyCodes[i - 1], false))))
								{
									shift = Conversions.ToLong(Operators.SubtractObject(shift, keyCodes[i]));
								}
								if (Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(Operators.SubtractObject(shift, keyCodes[i]), 0, false)), Operators.CompareObjectLessEqual(keyCodes[i], keyCodes[i - 1], false))))
								{
									shift = Conversions.ToLong(Operators.SubtractObject(shift, keyCodes[i]));
								}
								if (Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(keyCodes[i], shift, false)), Operators.CompareObjectGreaterEqual(keyCodes[i], keyCodes[i - 1], false))))
								{
									shift = Conversions.ToLong(Operators.AddObject(shift, keyCodes[i]));
								}
								if (Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectLess(keyCodes[i], shift, false)), Operators.CompareObjectGreaterEqual(keyCodes[i], keyCodes[i - 1], false))))
								{
									shift = Conversions.ToLong(Operators.AddObject(shift, keyCodes[i]));
								}
							}
						}
						Encrypted = Strings.Replace(Encrypted, "£§£", "'", 1, -1, CompareMethod.Binary);
						for (int i = 1; i <= Strings.Len(Encrypted); i++)
						{
							string pair = Conversion.Str(Strings.Asc(Strings.Mid(Encrypted, i, 1)) - 100).Replace(" ", "");
							if (i == Strings.Len(Encrypted))
							{
								pair = pair.Replace(" ", "");
								digits += pair;
							}
							else
							{
								if (Strings.Len(pair.Replace(" ", "")) == 1)
								{
									pair = "0" + pair.Replace(" ", "");
								}
								// A character below code 100 cannot come from TR2KEncrypt and
								// empties the result: 'abc' gives -3 at once.
								if (Operators.CompareString(Strings.Left(pair.Replace(" ", ""), 1), "-", false) == 0)
								{
									return string.Empty;
								}
								digits += pair;
							}
						}
						Encrypted = digits.Replace(" ", "");
						for (int i = 1; i <= Strings.Len(Encrypted); i += 3)
						{
							groups = groups + Strings.Mid(Encrypted, i, 3) + " ";
						}
						// A two-digit last group means the last pair's leading 0 was lost: 'vzg'
						// gives 18, 22 and 3, grouped 182 and 23, and the 0 goes back to make 182
						// and 203.
						string lastGroup = Strings.Mid(groups, Strings.Len(groups) - 3).Replace(" ", "");
						if (Strings.Len(lastGroup) == 2)
						{
							lastGroup = Strings.Mid(groups, Strings.Len(groups) - 1);
							Encrypted = Strings.Mid(groups, 1, Strings.Len(groups) - 2) + "0" + lastGroup;
						}
						else
						{
							Encrypted = groups;
						}
						for (int i = 1; i <= Strings.Len(Encrypted); i++)
						{
							string character = Strings.Mid(Encrypted, i, 1);
							number += character;
							if (Operators.CompareString(character, " ", false) == 0)
							{
								// Each number before a space, minus shift, is one character code:
								// 203 minus 98 gives 105, 'i'.
								value = Conversions.ToInteger(Strings.Mid(number, 1, Strings.Len(number) - 1));
								code = value - shift;
								plain += Conversions.ToString(Strings.Chr((int)code));
								number = "";
							}
						}
						result = plain;
					}
				}
				catch (Exception)
				{
					result = string.Empty;
				}
			}
			return result;
		}

		private static string cryptoKey = "CRYPTO_KEY_PLACEHOLDER";

		/// <summary>
		/// Eight bytes, the block size TripleDES requires of an IV.
		/// </summary>
		private static byte[] lbtVector = new byte[]
		{
			1,
			2,
			3,
			4,
			5,
			6,
			7,
			8
		};

		private static bool LogedIn = false;
	}
}
