using System;
using ActivationLib;

namespace ActivationExample
{
	/// Does a caller's part with ActivationLib: makes an activation key and its passwords,
	/// then keeps the trial and licence information encrypted beside the program and reads
	/// it back.
	class Program
	{
		static void Main()
		{
			Crypto crypto = new Crypto("Launchpad");
			int key = crypto.GenerateKey();
			Console.WriteLine("Activation key: {0}", key);

			long password = crypto.GeneratePassword(key);
			Console.WriteLine("Password: {0} (valid: {1})", password, crypto.isValidPassword(password, key));
			long prefixed = crypto.GeneratePassword(key, "LP");
			Console.WriteLine("Password with prefix LP: {0} (valid: {1})", prefixed, crypto.isValidPassword(prefixed, key, "LP"));
			long licensed = crypto.GeneratePassword(key, 5, "LP");
			int count = crypto.GetLicensesWithPrefix(licensed, key);
			Console.WriteLine("Password for licences: {0} (licences: {1})", licensed, count);

			HashSerializer serializer = new HashSerializer();
			// Before the first save there is no file, so DeSerialize gives null and the trial starts today.
			ActivationInfo activation = new ActivationInfo(serializer.DeSerialize("activation.dat"));
			activation.Key = key;
			activation.Password = password;
			LicenseInfo licenses = new LicenseInfo(null);
			licenses.Total_Licenses = count;
			licenses.Used_Licenses = 1;
			serializer.Serialize(activation.getHash(), "activation.dat");
			serializer.Serialize(licenses.getHash(), "licenses.dat");

			activation = new ActivationInfo(serializer.DeSerialize("activation.dat"));
			licenses = new LicenseInfo(serializer.DeSerialize("licenses.dat"));
			Console.WriteLine("Read back: {0}", activation);
			Console.WriteLine("Trial days left: {0}", activation.DaysLeft);
			Console.WriteLine("Licences remaining: {0} of {1}", licenses.Remaining_Licenses, licenses.Total_Licenses);
		}
	}
}
