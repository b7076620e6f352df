/*
 * Checks ActivationLib from outside: ActivationInfo's thirty-day trial, Crypto passwords for a key
 * with an optional prefix and licence count, and Crypto's text and table encryption. The last test
 * runs the example program in an empty folder and checks that its saved tables are encrypted and
 * read back.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using ActivationLib;
using Xunit;

namespace ActivationLib.Tests
{
	public class ActivationTests
	{
		static Hashtable FirstRun(DateTime date)
		{
			Hashtable ht = new Hashtable();
			ht.Add("KEY", "1234567");
			ht.Add("PASS", "8642502");
			ht.Add("DATE", date.ToString());
			return ht;
		}

		[Fact]
		public void TrialCountsThirtyDaysDownFromTheFirstRun()
		{
			// A null table means no saved state, so the trial starts today with all thirty days.
			ActivationInfo fresh = new ActivationInfo(null);
			Assert.Equal(30, fresh.DaysLeft);
			Assert.Equal(DateTime.Today, fresh.Date);
			// Ten days in leaves 30 - 10 = 20; thirty-one days in gives 0, not -1, so the count
			// stops at zero.
			Assert.Equal(20, new ActivationInfo(FirstRun(DateTime.Today.AddDays(-10))).DaysLeft);
			Assert.Equal(0, new ActivationInfo(FirstRun(DateTime.Today.AddDays(-31))).DaysLeft);

			// Key, password and first-run date must all survive getHash followed by the
			// constructor.
			ActivationInfo reread = new ActivationInfo(new ActivationInfo(FirstRun(DateTime.Today.AddDays(-3))).getHash());
			Assert.Equal(1234567, reread.Key);
			Assert.Equal(8642502L, reread.Password);
			Assert.Equal(DateTime.Today.AddDays(-3), reread.Date);
		}

		[Fact]
		public void PasswordIsValidForItsKeyAndPrefixOnly()
		{
			Crypto crypto = new Crypto("Launchpad");
			int key = crypto.GenerateKey();
			Assert.InRange(key, 1000000, 8999999);
			Assert.True(crypto.isValidPassword(crypto.GeneratePassword(key), key));
			Assert.False(crypto.isValidPassword(crypto.GeneratePassword(key), key + 1));

			// A prefix made in lower case still checks against "LP", while another prefix or key
			// fails.
			long prefixed = crypto.GeneratePassword(key, "lp");
			Assert.True(crypto.isValidPassword(prefixed, key, "LP"));
			Assert.False(crypto.isValidPassword(prefixed, key, "AB"));
			Assert.False(crypto.isValidPassword(prefixed, key + 1, "LP"));
		}

		[Fact]
		public void PasswordCarriesItsLicenceCount()
		{
			Crypto crypto = new Crypto("Launchpad");
			int key = crypto.GenerateKey();
			// Passwords without a prefix are read with GetLicenses, prefixed ones with
			// GetLicensesWithPrefix; both return the 12 put in.
			Assert.Equal(12, crypto.GetLicenses(crypto.GeneratePassword(key, 12), key));
			Assert.Equal(12, crypto.GetLicensesWithPrefix(crypto.GeneratePassword(key, 12, "LP"), key));
			Assert.True(crypto.isValidPassword_License(crypto.GeneratePassword(key, 12, "LP"), key, "LP"));
			Assert.False(crypto.isValidPassword_License(crypto.GeneratePassword(key, 12, "LP"), key, "AB"));

			LicenseInfo licenses = new LicenseInfo(null);
			licenses.Total_Licenses = 12;
			licenses.Used_Licenses = 5;
			// Remaining is total minus used, 12 - 5 = 7, after a getHash round trip.
			Assert.Equal(7, new LicenseInfo(licenses.getHash()).Remaining_Licenses);
		}

		[Fact]
		public void EncryptedTextAndTableDecryptBack()
		{
			Crypto crypto = new Crypto("Launchpad");
			string cipher = crypto.Encrypt("Trial started 12/16/2026");
			Assert.NotEqual("Trial started 12/16/2026", cipher);
			Assert.Equal("Trial started 12/16/2026", crypto.Decrypt(cipher));

			Hashtable table = new Hashtable();
			table.Add("TOTAL_LIC", "12");
			// Non-ASCII letters and a space must come back unchanged.
			table.Add("USED_LIC", "éà 5");
			Hashtable decrypted = crypto.Decrypt(crypto.Encrypt(table));
			Assert.Equal("12", decrypted["TOTAL_LIC"]);
			Assert.Equal("éà 5", decrypted["USED_LIC"]);
			Assert.Null(crypto.Encrypt((Hashtable)null));
		}

		[Fact]
		public void ExampleKeepsItsTablesEncryptedBesideItselfAndReadsThemBack()
		{
			// HashSerializer works beside the entry assembly, so it runs in the example program.
			string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
			// An empty folder holds no earlier activation.dat or licenses.dat, so the example's
			// trial starts fresh.
			foreach (string file in new[] { "ActivationExample.exe", "ActivationLib.dll" })
				File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), Path.Combine(folder, file));
			ProcessStartInfo start = new ProcessStartInfo("mono", Path.Combine(folder, "ActivationExample.exe"));
			start.UseShellExecute = false;
			start.RedirectStandardOutput = true;
			string output;
			using (Process example = Process.Start(start))
			{
				// Output is read to the end before waiting, so a full pipe cannot stall the child.
				output = example.StandardOutput.ReadToEnd();
				example.WaitForExit();
			}

			string key = Regex.Match(output, @"Activation key: (\d+)").Groups[1].Value;
			Assert.Contains("Read back: Key: " + key + " ", output);
			Assert.Contains("Trial days left: 30", output);
			// The example sets five licences and one used, so 4 of 5 remain.
			Assert.Contains("Licences remaining: 4 of 5", output);
			// The key must not appear as plain text in the saved file.
			Assert.DoesNotContain(key, File.ReadAllText(Path.Combine(folder, "activation.dat")));
		}
	}
}
