using System;
using System.IO;
using System.Security.Cryptography;
using System.Windows.Forms;
using System.Text;
using System.Collections;

namespace ActivationLib
{
	/// Crypto Class.  
	/// Provides and encapsulates all cryptography services and 
	/// functions for the class. 
	/// This class is used to encrypt and decrypt the data that is
	/// stored on the local hard drive.
	/// Resposible for generating activation keys, and password.
	/// Also validates password as valid.
	public class Crypto
	{
		// constants used for generation of keys
		internal const int MinKeyValue = 1000000;
		internal const int MaxKeyValue = 9000000;
	
		// variables for the class
		internal TripleDESCryptoServiceProvider Cipher = null;
		internal byte[] KeyBytes; // generated from product name
		internal byte[] InitVector; // generated from product name
		internal string ProductCode=null;
		/// Default Constructor
		/// Name of the product that will be using this class
		public Crypto(string product)
		{

			// create key
			// the key is based on the name of the product
			// it will be used to encrypt/decrypt the serialized hasttable
			char pad = '0';
			string m = SystemInformation.ComputerName;
			for(int i=0;i < product.Length;i++)
			{
				if (char.IsLetterOrDigit(product[i]))
				{
					ProductCode+=product[i];
				}
			}
			m += ProductCode; //machinename + product name
			if (m.Length > 24)m = m.Substring(0,24); // key must be 24 bytes
			KeyBytes=Encoding.Default.GetBytes(m.PadRight(24, pad));
			InitVector=Encoding.Default.GetBytes(m.Substring(0,8).PadRight(8,pad));
			
			// instantiate new des provider
			Cipher=new TripleDESCryptoServiceProvider();
		}
		/// Decrypt the an encrypted text string
		/// Encrypt text
		/// Decrypted text
		public string Decrypt(string encryptedText)
		{
			return __doDES(encryptedText, Cipher.CreateDecryptor(KeyBytes,InitVector));
		}
		/// Accepts a hashtable and decrypts all keys and their
		/// values.
		/// HashTable of encrypted values
		/// HashTable of decrypted values
		public Hashtable Decrypt(Hashtable encryptedHash)
		{
			Hashtable hash=null;
			if(encryptedHash != null)
			{
				hash = new Hashtable();
				foreach(DictionaryEntry d in encryptedHash)
				{
					hash[d.Key] = __doDES(d.Value.ToString(), Cipher.CreateDecryptor(KeyBytes,InitVector));
				}
			}
			return hash;
		}
		/// Accepts a hashtable and encrypts all keys and their
		/// values.
		/// Hashtable of unencrypted values
		/// Hashtable of encrypted values
		public Hashtable Encrypt(Hashtable plainHash)
		{
			Hashtable hash=null;
			if(plainHash != null)
			{
				hash = new Hashtable();
				foreach(DictionaryEntry d in plainHash)
				{
					hash[d.Key] = __doDES(d.Value.ToString(), Cipher.CreateEncryptor(KeyBytes,InitVector));
				}
			}
			return hash;
		}
		/// Encrypts a string and returns the encrypted version
		/// Plain text
		/// Encrypted 
		public string Encrypt(string plainText)
		{
			return __doDES(plainText, Cipher.CreateEncryptor(KeyBytes,InitVector));
		}
		/// Function that will perform the actually encryption/
		/// decryption.
		/// Can encrypt/decrypt the given input
		///   depending on the transform passed in
		/// Input
		/// Transform function
		/// Return the computed transform
		private string __doDES(string input, ICryptoTransform transform)
		{
			MemoryStream m=new MemoryStream();
			CryptoStream cs = new CryptoStream(m, transform, CryptoStreamMode.Write);
			Byte[] b = System.Text.Encoding.Default.GetBytes(input);
			cs.Write(b,0,b.Length);
			cs.FlushFinalBlock();
			return Encoding.Default.GetString(m.ToArray());
		}
		/// Generates an activation key randomly in the range
		/// defined in the MAX and MIN defines for the class.
		/// Randoml;y generated activation key.
		public int GenerateKey()
		{
			byte[] buffer = new byte[4];
			using (RandomNumberGenerator rnd = RandomNumberGenerator.Create())
			{
				rnd.GetBytes(buffer);
			}
			uint value = BitConverter.ToUInt32(buffer, 0);
			return MinKeyValue + (int)(value % (uint)(MaxKeyValue - MinKeyValue));
		}
		/// Generates a password by multiplying the key
		/// by 7, and 533 is added.
		/// (e.g. 7 * key + 533
		public long GeneratePassword(int key)
		{
			return 7 * key + 533;
		}
		/// Generates a password by multiplying the key
		/// by 7, and 533 is added.
		/// (e.g. 7 * key + 533
		public long GeneratePassword(int key, string prefix)
		{
			return insertProductEncryption(GeneratePassword(key), prefix);
		}
		/// Generates a password by multiplying the key
		/// by 7, and 534 is added by there are x number
		/// of licenses.
		/// (e.g. 7 * key + 534 + m
		public long GeneratePassword(int key, int licenses)
		{
			return 7 * key + 534 + licenses;
		}
		/// Generates a password by multiplying the key
		/// by 7, and 534 is added by there are x number
		/// of licenses.
		/// (e.g. 7 * key + 534 + m
		public long GeneratePassword(int key, int licenses, string prefix)
		{
			return insertProductEncryption(GeneratePassword(key, licenses), prefix);
		}
		/// Returns the amount of licenses the password provides
		/// Unsigned 64 bit password
		/// The key the password is for
		/// Number of licenses the password provides
		public int GetLicenses(long password, int key)
		{
			return (int)(password - 7 * key - 534);
		}
		/// Returns the amount of licenses the password provides
		/// It also removes the extra characters that were
		/// inserted to further protect it.
		/// Unsigned 64 bit password
		/// The key the password is for
		/// Number of licenses the password provides
		public int GetLicensesWithPrefix(long password, int key)
		{
			return GetLicenses(removeProductEncryption(password), key);
		}
		/// Returns true if the password was a valid 
		public bool isValidPassword(long password, int key)
		{
			bool result = false;
			if (key == (password - 533)/7) result = true;
			return result;
		}
		/// This version will also remove the prefix inserted into 
		/// the password and check it before checking the password.
		public bool isValidPassword(long password, int key, string prefix)
		{
			return isProductEncryptValid(password, prefix) && isValidPassword(removeProductEncryption(password), key);
		}
		/// /// Returns true if the password was a valid 
		public bool isValidPassword_License(long password, int key)
		{
			bool result = false;
			int licenses = GetLicenses(password, key);
			if (key == (password - 534 - licenses)/7) result = true;
			return result;
		}
		/// This version also removes the prefix inserted into the password
		/// and checkes it before checking the password.
		public bool isValidPassword_License(long password, int key, string prefix)
		{
			return  isProductEncryptValid(password, prefix) && isValidPassword_License(removeProductEncryption(password), key);
		}
		/// Used to generate the passwords
		/// Password
		/// Product name
		private long insertProductEncryption(long password, string prefix)
		{
			prefix = prefix.ToUpper();
			string password_prefix = password + "";

			string firstSix  = Convert.ToInt16(prefix[0])+""+Convert.ToInt16(prefix[1]);
			firstSix = firstSix.Substring(0,4);
			for (int i=0; i < firstSix.Length;i++)
			{
				password_prefix = password_prefix.Insert(2*i+1,firstSix.Substring(i, 1));
			}

			return long.Parse(password_prefix);
		}
		/// Removes the extra characters inserted into the password when it was generated
		/// Unsigned 64 bit passwprd
		/// Password
		private long removeProductEncryption(long password)
		{
			string password_noprefix = password + "";
			for (int x= 3; x > -1; x--)
			{
				password_noprefix = password_noprefix.Remove(2*x+1, 1);
			}
			return long.Parse(password_noprefix);
		}
		/// Validates that the prefix is correct in the password
		/// Unsigned 64 bit password
		/// Product name
		private bool isProductEncryptValid(long password, string prefix)
		{
			prefix = prefix.ToUpper();
			string password_prefix = password + "";

			string firstSix  = Convert.ToInt16(prefix[0])+""+Convert.ToInt16(prefix[1]);
			firstSix = firstSix.Substring(0,4);
			for (int i=0; i < 4;i++)
			{
				if (password_prefix[2*i+1] != firstSix[i])
					return false;
			}

			return true;
		}

	}
}
