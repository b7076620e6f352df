using System;
using System.Collections;
using System.Security.Cryptography;

namespace ActivationLib
{
	/// The class represents all activation-related information
	public class ActivationInfo
	{

		internal int KeyValue;
		internal long PasswordValue;
		internal DateTime DateValue;
		internal DateTime BaseDate = new DateTime(1900,1,1);
		internal byte DaysLeftValue;
		/// The constructor for the class
		/// accepts a hashtable to fill in the private fields of the class
		/// Pass null to intialize the information to defualt values
		///      indicating that the software has not been activated.
		/// Key: Activation Key for the product
		/// Pass: Password for the product
		/// Date: The date the software was first opened
		public ActivationInfo(Hashtable ht)
		{
			if (ht == null)
			{
				KeyValue = 0;
				PasswordValue = 0;
				DateValue = BaseDate;
			}
			else
			{
				KeyValue = Convert.ToInt32(ht["KEY"]);
				PasswordValue = Convert.ToInt64(ht["PASS"]);
				DateValue = Convert.ToDateTime(ht["DATE"]);

			}
			CalculateDaysLeft();
		}
		/// Activation Key for the product
		public int Key
		{
			get{return KeyValue;}
			set{KeyValue=value;}
		}
		/// Password for the product
		public long Password
		{
			get{return PasswordValue;}
			set{PasswordValue=value;}
		}
		/// Date the software was first opened
		public DateTime Date
		{
			get{return DateValue;}
		}
		/// Days lef tin the free trial period
		public byte DaysLeft
		{
			get {return DaysLeftValue;}
		}
		/// Sets DaysLeft
		private void CalculateDaysLeft()
		{
			if (DateValue.CompareTo(BaseDate) == 0)
			{
				DateValue = DateTime.Today;
				DaysLeftValue = 30;
			}
			else
			{
				TimeSpan ts = DateTime.Today-DateValue;
				if (ts.Days > 30)
					DaysLeftValue = 0;
				else
					DaysLeftValue = (byte)(30-ts.Days);
			}
		}
		/// Returns an hashtable representation of the ActivationInfo class
		/// This is needed when encrypting and serializing the data.
		/// HashTable of the class data
		public Hashtable getHash()
		{
			Hashtable ht = new Hashtable();
			ht.Add("KEY",KeyValue.ToString());
			ht.Add("PASS",PasswordValue.ToString());
			ht.Add("DATE",DateValue.ToString());
			return ht;
		}
		/// Overrides ToString()
		/// String representation of the class
		public override string ToString()
		{
			return string.Format("Key: {0} Password: {1} Date: {2} DaysLeft: {3}", KeyValue, PasswordValue, DateValue, DaysLeftValue);
		}
	}
}
