using System;
using System.Collections;

namespace ActivationLib
{
	/// Summary description for LicenseInfo.
	/// Represents all of the information pertaining to the number
	/// of licenses
	public class LicenseInfo
	{

		internal int TotalCount;
		internal int UsedCount;
		internal bool IsTampered;
		/// Constructor for the class
		/// pass an hashtable to initilize the class
		///		Pass null to initialize all values to 0
		///		Total_Lic: Total Licenses using product
		///		Total_Used: Licenses being used.
		public LicenseInfo(Hashtable ht)
		{
			if(ht == null)
			{
				TotalCount = 0;
				UsedCount = 0;
				return;
			}
			TotalCount = Convert.ToInt32(ht["TOTAL_LIC"]);
			UsedCount = Convert.ToInt32(ht["USED_LIC"]);
		}
		/// Returns the tampered status
		public bool Tampered
		{
			get{return IsTampered;}
		}
		/// Return or sets the Total Licenses
		public int Total_Licenses
		{
			get{return TotalCount;}
			set{TotalCount=value;}
		}
		/// Returns or sets the number of used licenses
		public int Used_Licenses
		{
			get{return UsedCount;}
			set{UsedCount=value;}
		}
		/// Returns the number of remaining licenses.
		/// Total - Used 
		public int Remaining_Licenses
		{
			get{return TotalCount - UsedCount;}
		}
		/// Returns an hashtable representation of the LicenseInfo
		/// class.  Needed for serialization and encryption. 
		/// hashtable of class
		public Hashtable getHash()
		{
			Hashtable ht = new Hashtable();
			ht.Add("TOTAL_LIC",TotalCount.ToString());
			ht.Add("USED_LIC",UsedCount.ToString());
			return ht;
		}

		public override string ToString()
		{
			return string.Format("{0} {1}",TotalCount.ToString(), UsedCount.ToString());
		}
	}
}
