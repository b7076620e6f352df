using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Windows.Forms;

namespace ActivationLib
{
	/// Serializes and Deserializes Hashtable information using the binary
	/// formatter.  
	/// The HashTable is encrypted and decryted using the Crypto Class
	/// The name of the product is used for the encyrpt/decrypt keys.
	public class HashSerializer 
	{
		public HashSerializer()
		{
		}
		/// Encrpyts the hashtable and serializes it as a binary file
		/// with the filename
		/// hashtable to be encrypted and serialized
		/// Filename to store the data as.
		public void Serialize(Hashtable info, string filename)
		{
			if (filename == null || filename.Length == 0) return;

			string fullPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location), filename);
			Stream fs = File.Open(fullPath, FileMode.Create);
			BinaryFormatter bw = new BinaryFormatter();
			try
			{
				Crypto c = new Crypto("PelroriaActivationLib"); // generic name
				Hashtable encrypted = c.Encrypt(info);
				c=null; // release of memory that might be held by the Crypto class
				bw.Serialize( fs, encrypted );
			}
			catch (SerializationException e)
			{
				MessageBox.Show("Failed to create Application database.");
				throw e;
			}finally
			{
				fs.Close();
			}
		}
		/// Deserializes a file from the filesystem that was stored in 
		/// binary format with the filename
		/// encyrpted HashTable
		/// Filename of the binary file
		public Hashtable DeSerialize(string filename)
		{
			Hashtable encrypted=null;
			Hashtable info=null;
			
			string fullPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location), filename);
			if (File.Exists(fullPath))
			{
				Stream fs = File.Open(fullPath, FileMode.Open);
				try
				{
					BinaryFormatter b = new BinaryFormatter();
					b.Binder = new HashtableBinder();
					encrypted = (Hashtable) b.Deserialize(fs);
					if(encrypted != null)
					{
						Crypto c = new Crypto("PelroriaActivationLib");// generic name
						info = c.Decrypt(encrypted);
						c=null;// release of memory that might be held by the Crypto class
					}
				}
				catch (SerializationException e)
				{
					MessageBox.Show("Failed to load Application database.");
					throw e;
				}
				finally
				{
					fs.Close();
				}
			}
			return info;
		}
		/// Only allows the types stored in the Application database to be read back.
		private sealed class HashtableBinder : SerializationBinder
		{
			public override Type BindToType(string assemblyName, string typeName)
			{
				Type type = Type.GetType(typeName + ", " + assemblyName);
				if (type != typeof(Hashtable) && type != typeof(string))
					throw new SerializationException("Unexpected type in Application database.");
				return type;
			}
		}
	}
}
