using System;

namespace ObvoTra.Example
{
	// Example: logs in with the password given, then shows what Seguranca makes of a text.
	// Usage: ObvoTraExample.exe <password> <text>
	internal static class Program
	{
		private static int Main(string[] args)
		{
			if (args.Length != 2)
			{
				Console.WriteLine("Usage: ObvoTraExample.exe <password> <text>");
				return 1;
			}
			Seguranca.Login(args[0]);
			string encrypted = Seguranca.ENCRYPT(args[1]);
			Console.WriteLine("ENCRYPT:     \"" + encrypted + "\"");
			Console.WriteLine("DECRYPT:     \"" + Seguranca.DECRYPT(encrypted) + "\"");
			string tr2k = Seguranca.TR2KEncrypt(args[1], "");
			Console.WriteLine("TR2KEncrypt: \"" + tr2k + "\"");
			Console.WriteLine("TR2KDecrypt: \"" + Seguranca.TR2KDecrypt(tr2k, "") + "\"");
			return 0;
		}
	}
}
