using System;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices.ComTypes;
using System.Security.Cryptography;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace ObvoTra
{
	public class Seguranca
	{
		public static void Login(string Pass)
		{
			Seguranca.LogedIn = true;
			Pass = Seguranca.SimpleCrypt(Pass);
			bool flag = Operators.CompareString(Pass, "LOGIN_SECRET_PLACEHOLDER", false) != 0;
			if (flag)
			{
				Seguranca.LogedIn = false;
			}
		}

		public static string ENCRYPT(string sInputVal)
		{
			bool flag = !Seguranca.LogedIn;
			string result;
			if (flag)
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
					byte[] bytes = Encoding.UTF8.GetBytes(sInputVal);
					tripleDESCryptoServiceProvider.Key = md5CryptoServiceProvider.ComputeHash(Encoding.UTF8.GetBytes(simpleCrypt));
					tripleDESCryptoServiceProvider.IV = Seguranca.lbtVector;
					sInputVal = Convert.ToBase64String(tripleDESCryptoServiceProvider.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length));
					result = sInputVal;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					Exception ex2 = ex;
					result = string.Empty;
					ProjectData.ClearProjectError();
				}
				finally
				{
					tripleDESCryptoServiceProvider.Clear();
					md5CryptoServiceProvider.Clear();
					tripleDESCryptoServiceProvider = null;
					md5CryptoServiceProvider = null;
				}
			}
			return result;
		}

		public static string DECRYPT(string sQueryString)
		{
			bool flag = !Seguranca.LogedIn;
			string result;
			if (flag)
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
					byte[] array = Convert.FromBase64String(sQueryString);
					tripleDESCryptoServiceProvider.Key = md5CryptoServiceProvider.ComputeHash(Encoding.UTF8.GetBytes(simpleCrypt));
					tripleDESCryptoServiceProvider.IV = Seguranca.lbtVector;
					string @string = Encoding.UTF8.GetString(tripleDESCryptoServiceProvider.CreateDecryptor().TransformFinalBlock(array, 0, array.Length));
					result = @string;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					Exception ex2 = ex;
					result = string.Empty;
					ProjectData.ClearProjectError();
				}
				finally
				{
					tripleDESCryptoServiceProvider.Clear();
					md5CryptoServiceProvider.Clear();
					tripleDESCryptoServiceProvider = null;
					md5CryptoServiceProvider = null;
				}
			}
			return result;
		}

		public static string SimpleCrypt(string Text)
		{
			bool flag = !Seguranca.LogedIn;
			string result;
			if (flag)
			{
				result = "";
			}
			else
			{
				int num = 1;
				int num2 = Strings.Len(Text);
				string right = null;
				for (int i = num; i <= num2; i++)
				{
					bool flag2 = Strings.Asc(Strings.Mid(Text, i, 1)) < 128;
					if (flag2)
					{
						right = Conversions.ToString(Strings.Asc(Strings.Mid(Text, i, 1)) + 128);
					}
					else
					{
						bool flag3 = Strings.Asc(Strings.Mid(Text, i, 1)) > 128;
						if (flag3)
						{
							right = Conversions.ToString(Strings.Asc(Strings.Mid(Text, i, 1)) - 128);
						}
					}
					StringType.MidStmtStr(ref Text, i, 1, Conversions.ToString(Strings.Chr(Conversions.ToInteger(right))));
				}
				result = Text;
			}
			return result;
		}

		public static string TR2KEncrypt(string Plain, string sEncKey)
		{
			bool flag = !Seguranca.LogedIn;
			string result;
			if (flag)
			{
				result = "";
			}
			else
			{
				string text = "";
				try
				{
					bool flag2 = Operators.CompareString(sEncKey, "", false) == 0;
					if (flag2)
					{
						sEncKey = "TR2000";
					}
					object[] array = new object[checked(sEncKey.Length + 1)];
					long num = 0L;
					int num2 = 1;
					checked
					{
						int num3 = sEncKey.Length;
						for (int i = num2; i <= num3; i++)
						{
							string text2 = Strings.Mid(sEncKey, i, 1);
							array[i] = Strings.Asc(text2);
							bool flag3 = i == 1;
							if (flag3)
							{
								num = Conversions.ToLong(array[i]);
							}
							else
							{
								bool flag4 = Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(Operators.SubtractObject(num, array[i]), 0, false)), Operators.CompareObjectLessEqual(array[i], array[i - 1], false)));
								if (flag4)
								{
									num = Conversions.ToLong(Operators.SubtractObject(num, array[i]));
								}
								bool flag5 = Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(Operators.SubtractObject(num, array[i]), 0, false)), Operators.CompareObjectLessEqual(array[i], array[i - 1], false)));
								if (flag5)
								{
									num = Conversions.ToLong(Operators.SubtractObject(num, array[i]));
								}
								bool flag6 = Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(array[i], num, false)), Operators.CompareObjectGreaterEqual(array[i], array[i - 1], false)));
								if (flag6)
								{
									num = Conversions.ToLong(Operators.AddObject(num, array[i]));
								}
								bool flag7 = Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectLess(array[i], num, false)), Operators.CompareObjectGreaterEqual(array[i], array[i - 1], false)));
								if (flag7)
								{
									num = Conversions.ToLong(Operators.AddObject(num, array[i]));
								}
							}
						}
						int num4 = 1;
						int num5 = Plain.Length;
						for (int i = num4; i <= num5; i++)
						{
							string text2 = Strings.Mid(Plain, i, 1);
							int num6 = (int)(Strings.Asc(text2) + num);
							bool flag8 = num6 >= 100;
							if (flag8)
							{
								text = text + Conversions.ToString(Strings.Asc(text2) + num) + " ";
							}
							bool flag9 = num6 <= 99;
							if (flag9)
							{
								text = text + "0" + Conversions.ToString(Strings.Asc(text2) + num) + " ";
							}
						}
						string text3 = text.Replace(" ", "");
						int num7 = Conversions.ToInteger(Strings.Mid(text3, 1, 2));
						string text4 = Conversions.ToString(Strings.Chr(num7 + 100));
						string text5 = text4;
						int num8 = 3;
						int num9 = Strings.Len(text3);
						for (int i = num8; i <= num9; i += 2)
						{
							num7 = Conversions.ToInteger(Strings.Mid(text3, i, 2));
							text4 = Conversions.ToString(Strings.Chr(num7 + 100));
							bool flag12 = i == Strings.Len(text3);
							if (flag12)
							{
								text5 += text4;
							}
							else
							{
								bool flag15 = Operators.CompareString(Strings.Left(Conversion.Str(num7).Replace(" ", ""), 1), "-", false) == 0;
								if (flag15)
								{
									result = string.Empty;
									return result;
								}
								text5 += text4;
							}
						}
						result = Strings.Replace(Strings.Trim(text5), "'", "£§£", 1, -1, CompareMethod.Binary);
					}
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					Exception ex2 = ex;
					result = string.Empty;
					ProjectData.ClearProjectError();
				}
			}
			return result;
		}

		public static string TR2KDecrypt(string Encrypted, string sEncKey)
		{
			bool flag = !Seguranca.LogedIn;
			string result;
			if (flag)
			{
				result = "";
			}
			else
			{
				long num = 0L;
				try
				{
					bool flag2 = Operators.CompareString(sEncKey, "", false) == 0;
					if (flag2)
					{
						sEncKey = "TR2000";
					}
					object[] array = new object[checked(Strings.Len(sEncKey) + 1)];
					string text2 = "";
					long num2 = 0L;
					long num3 = 0L;
					string text3 = "";
					string text4 = "";
					string text5 = "";
					int num5 = 1;
					checked
					{
						int num6 = Strings.Len(sEncKey);
						for (int i = num5; i <= num6; i++)
						{
							string text6 = Strings.Mid(sEncKey, i, 1);
							array[i] = Strings.Asc(text6);
							bool flag3 = i == 1;
							if (flag3)
							{
								num = Conversions.ToLong(array[i]);
							}
							else
							{
								bool flag4 = Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(Operators.SubtractObject(num, array[i]), 0, false)), Operators.CompareObjectLessEqual(array[i], array[i - 1], false)));
								if (flag4)
								{
									num = Conversions.ToLong(Operators.SubtractObject(num, array[i]));
								}
								bool flag5 = Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(Operators.SubtractObject(num, array[i]), 0, false)), Operators.CompareObjectLessEqual(array[i], array[i - 1], false)));
								if (flag5)
								{
									num = Conversions.ToLong(Operators.SubtractObject(num, array[i]));
								}
								bool flag6 = Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectGreaterEqual(array[i], num, false)), Operators.CompareObjectGreaterEqual(array[i], array[i - 1], false)));
								if (flag6)
								{
									num = Conversions.ToLong(Operators.AddObject(num, array[i]));
								}
								bool flag7 = Conversions.ToBoolean(Operators.AndObject(Operators.AndObject(i >= 2, Operators.CompareObjectLess(array[i], num, false)), Operators.CompareObjectGreaterEqual(array[i], array[i - 1], false)));
								if (flag7)
								{
									num = Conversions.ToLong(Operators.AddObject(num, array[i]));
								}
							}
						}
						Encrypted = Strings.Replace(Encrypted, "£§£", "'", 1, -1, CompareMethod.Binary);
						string text7 = Encrypted;
						int num7 = 1;
						int num8 = Strings.Len(text7);
						for (int i = num7; i <= num8; i++)
						{
							string text6 = Conversion.Str(Strings.Asc(Strings.Mid(text7, i, 1)) - 100).Replace(" ", "");
							bool flag9 = i == Strings.Len(text7);
							if (flag9)
							{
								text6 = text6.Replace(" ", "");
								text5 += text6;
							}
							else
							{
								bool flag10 = Strings.Len(text6.Replace(" ", "")) == 1;
								if (flag10)
								{
									text6 = "0" + text6.Replace(" ", "");
								}
								bool flag11 = Operators.CompareString(Strings.Left(text6.Replace(" ", ""), 1), "-", false) == 0;
								if (flag11)
								{
									result = string.Empty;
									return result;
								}
								text5 += text6;
							}
						}
						Encrypted = text5.Replace(" ", "");
						int num9 = 1;
						int num10 = Strings.Len(Encrypted);
						for (int i = num9; i <= num10; i += 3)
						{
							text4 = text4 + Strings.Mid(Encrypted, i, 3) + " ";
						}
						string text8 = Strings.Mid(text4, Strings.Len(text4) - 3).Replace(" ", "");
						bool flag12 = Strings.Len(text8) == 2;
						if (flag12)
						{
							text8 = Strings.Mid(text4, Strings.Len(text4) - 1);
							Encrypted = Strings.Mid(text4, 1, Strings.Len(text4) - 2) + "0" + text8;
						}
						else
						{
							Encrypted = text4;
						}
						int num11 = 1;
						int num12 = Strings.Len(Encrypted);
						for (int i = num11; i <= num12; i++)
						{
							string text9 = Strings.Mid(Encrypted, i, 1);
							text2 += text9;
							bool flag13 = Operators.CompareString(text9, " ", false) == 0;
							if (flag13)
							{
								num2 = Conversions.ToInteger(Strings.Mid(text2, 1, Strings.Len(text2) - 1));
								num3 = num2 - num;
								text3 += Conversions.ToString(Strings.Chr((int)num3));
								text2 = "";
							}
						}
						result = text3;
					}
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					Exception ex2 = ex;
					result = string.Empty;
					ProjectData.ClearProjectError();
				}
			}
			return result;
		}

		private static string cryptoKey = "CRYPTO_KEY_PLACEHOLDER";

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
