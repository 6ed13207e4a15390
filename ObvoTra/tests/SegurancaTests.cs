/*
 * Checks the Seguranca ciphers by setting its private LogedIn flag through reflection, so no test
 * needs the real password: a wrong Login empties every answer, ENCRYPT with DECRYPT, SimpleCrypt
 * applied twice and the TR2K pair with the default and an own key each round-trip, and malformed
 * input comes back empty.
 */
using System.Reflection;
using ObvoTra;
using Xunit;

namespace ObvoTra.Tests
{
	// One class, so the tests that touch Seguranca's static login state never run at once.
	public class SegurancaTests
	{
		// The tests start behind Login: they set its private flag themselves.
		private static void SetLogedIn(bool value)
		{
			// A rename of the field makes GetField return null, and every test fails here.
			typeof(Seguranca).GetField("LogedIn", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, value);
		}

		[Fact]
		public void WrongPasswordAnswersEmpty()
		{
			// Setting the flag first shows that Login lowers it on a wrong password, not that it
			// was never raised.
			SetLogedIn(true);
			Seguranca.Login("not the password");
			Assert.Equal("", Seguranca.ENCRYPT("texto"));
			Assert.Equal("", Seguranca.DECRYPT("dGV4dG8="));
			Assert.Equal("", Seguranca.SimpleCrypt("texto"));
			Assert.Equal("", Seguranca.TR2KEncrypt("texto", ""));
			Assert.Equal("", Seguranca.TR2KDecrypt("texto", ""));
		}

		[Fact]
		public void EncryptThenDecryptGivesTextBack()
		{
			SetLogedIn(true);
			// Accented letters check that UTF-8 survives the round trip.
			string encrypted = Seguranca.ENCRYPT("Olá, João! Ação às 8h");
			Assert.NotEqual("", encrypted);
			Assert.NotEqual("Olá, João! Ação às 8h", encrypted);
			Assert.Equal("Olá, João! Ação às 8h", Seguranca.DECRYPT(encrypted));
		}

		[Fact]
		public void DecryptOfTextThatIsNotBase64IsEmpty()
		{
			SetLogedIn(true);
			Assert.Equal("", Seguranca.DECRYPT("not base64 !"));
		}

		[Fact]
		public void SimpleCryptTwiceGivesTextBack()
		{
			SetLogedIn(true);
			string once = Seguranca.SimpleCrypt("Ponto 2026");
			Assert.NotEqual("Ponto 2026", once);
			Assert.Equal("Ponto 2026", Seguranca.SimpleCrypt(once));
		}

		[Theory]
		[InlineData("")]
		[InlineData("MinhaChave")]
		public void TR2KEncryptThenDecryptGivesTextBack(string key)
		{
			SetLogedIn(true);
			string encrypted = Seguranca.TR2KEncrypt("Terminal 12 entrada", key);
			Assert.NotEqual("", encrypted);
			Assert.Equal("Terminal 12 entrada", Seguranca.TR2KDecrypt(encrypted, key));
		}

		[Fact]
		public void TR2KDecryptOfForeignTextIsEmpty()
		{
			SetLogedIn(true);
			// 'a' gives -3, so decryption stops at the first character.
			Assert.Equal("", Seguranca.TR2KDecrypt("abc", ""));
		}
	}
}
