/*
 * Persists a set of user preferences as named values under one key in HKEY_CURRENT_USER, with no
 * copy held in memory. The constructor creates that key and seeds some of the values when the key
 * is absent. After that, every property opens the key on each access, reads or writes one value,
 * and closes it again. Getters open the key read-only; when a value is missing or not the expected
 * registry kind, they reopen it writable, store a fallback and return it. Integer and flag
 * settings are kept as DWORDs, fractional ones as formatted strings, and text settings as strings.
 */
using System;
using Microsoft.Win32;
using Valvinex.Imaging;

namespace Valvinex
{
	public class UserSettings
	{
		/// <summary>
		/// Members run 0 to 5 in declaration order; SaveType writes the chosen member as that int.
		/// </summary>
		public enum SaveOpType { normal, allimages, allUncombined, rawimages, timelapse, webCast }
		/// <summary>
		/// Subkey path relative to HKEY_CURRENT_USER; every member opens this same key, and the str
		/// constants below are the value names inside it.
		/// </summary>
		private const String strRegKey = "Software\\Valvinex Inst\\Envisage";
		private const String strImageDir = "ImageDir";
		private const String strDarkDir = "DarkDir";
		private const String strExposure = "Exposure";
		private const String strObjectSel = "ObjectSel";
		private const String strObjectName = "ObjectName";
		private const String strFileType = "FileType";
		private const String strSaveType = "SaveType";
		private const String strDarkSub = "DarkSub";
		private const String strMono = "Mono";
		private const String strCom = "Com";
		private const String strFocalLeng = "FocalLeng";
		private const String strTelescopeModel = "TelescopeModel";
		private const String strTelescopeSize = "TelescopeSize";
		private const String strObsObjectName = "ObsObjectName";
		private const String strSiteName = "SiteName";
		private const String strObserverName = "ObserverName";
		private const String strUserSetup = "UserSetup";
		private const String strFilterName = "FilterName";

		private const String strTempFeh = "TempFeh";
		private const String strAirMass = "AirMass";
		private const String strTimeLaps = "TimeLaps";
		private const String strScopeServer = "ScopeServer";
		private const String strScopePort = "ScopePort";
		private const String strRemoteOn = "RemoteOn";
		private const String strRemotePort = "RemotePort";
		//-----------------------------------------
		public UserSettings()
		{
			// OpenSubKey returns null when the key does not exist, and that is the only case that
			// triggers seeding; if the key exists but some values are missing, the getters fill
			// them in on first read instead.
			RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
			if(regConnect == null)
			{
				regConnect = Registry.CurrentUser.CreateSubKey(strRegKey);

				regConnect.SetValue(strImageDir, "c:\\Valvinex Images");
				regConnect.SetValue(strDarkDir, "c:\\Valvinex Images\\Darks");
				// A double is not a kind SetValue maps directly, so it is stored as its string
				// form, which is what the Exposure getter parses.
				regConnect.SetValue(strExposure, 0.001);
				regConnect.SetValue(strObjectSel, 0);
				regConnect.SetValue(strObjectName, "");
				regConnect.SetValue(strFileType, 0);
				regConnect.SetValue(strSaveType, SaveOpType.normal);
				regConnect.SetValue(strDarkSub, 0);
				regConnect.SetValue(strMono, 0);
				regConnect.SetValue(strCom, 1);
				regConnect.SetValue(strFocalLeng, 800);
				regConnect.SetValue(strRemotePort, 5404);
				regConnect.SetValue(strRemoteOn, 0);
			}

			// This covers both the opened and the newly created handle. Every member below
			// dereferences the opened key without a null check, so all of them depend on this
			// constructor having made the key exist.
			regConnect.Close();
		}
        //-----------------------------------------
		public bool DarkSub
		{
			// Stored as DWORD 0 or 1, and any nonzero DWORD reads as true. A missing value fails
			// when null is unboxed, and a non-DWORD value fails the cast. In both cases the catch
			// reopens the key writable, because the first handle is read-only, and resets the
			// value to 0.
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				int iDSub;

				try
				{
					iDSub = (int) regConnect.GetValue(strDarkSub);
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strDarkSub, 0);
					iDSub = 0;
				}

				regConnect.Close();

				if(iDSub != 0)
					return true;
				return false;
			}

			// Writes 1 or 0 as a DWORD, the kind the getter's int cast expects.
			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				
				if(value)
					regConnect.SetValue(strDarkSub, 1);
				else
					regConnect.SetValue(strDarkSub, 0);

				regConnect.Close();
			}
		}
        //-----------------------------------------
		public bool RemoteOn
		{
			// Same read pattern as DarkSub: nonzero means on, and an unreadable value is
			// overwritten with 0, which reads as off.
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				int ro;

				try
				{
					ro = (int) regConnect.GetValue(strRemoteOn);
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strRemoteOn, 0);
					ro = 0;
				}

				regConnect.Close();

				if(ro != 0)
					return true;
				return false;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				
				if(value)
					regConnect.SetValue(strRemoteOn, 1);
				else
					regConnect.SetValue(strRemoteOn, 0);

				regConnect.Close();
			}
		}
        //-----------------------------------------
		public int RemotePort
		{
			// Falls back to 5404, the same port the constructor seeds, when the value is missing
			// or not a DWORD.
			get
			{
				int port;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);

				try
				{
					port = (int) regConnect.GetValue(strRemotePort);
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strRemotePort, 5404);
					port = 5404;
				}

				regConnect.Close();

				return port;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				// The int is stored as a DWORD with no range check, so a number outside 0 to 65535
				// is stored as given.
				regConnect.SetValue(strRemotePort, value);
				

				regConnect.Close();
			}

		}
        //-----------------------------------------
		public bool Mono
		{
			// Reads the same way as DarkSub; an unreadable value is reset to 0, which reads as
			// false.
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				int iMono;

				try
				{
					iMono = (int) regConnect.GetValue(strMono);
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strMono, 0);
					iMono = 0;
				}

				regConnect.Close();

				if(iMono != 0)
					return true;
				return false;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				
				if(value)
					regConnect.SetValue(strMono, 1);
				else
					regConnect.SetValue(strMono, 0);

				regConnect.Close();
			}
		}
        //-----------------------------------------
		public ValvinexImage.FileType FileType
		{
			// The stored DWORD is unboxed to int and then cast to the enum, so an int with no
			// matching member comes back as an unnamed enum value. A missing or non-DWORD value is
			// reset to 0, and FileType.Jpeg is returned.
			get
			{
				
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				ValvinexImage.FileType iVal;

				try
				{
					iVal = (ValvinexImage.FileType) (int) regConnect.GetValue(strFileType);
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strFileType, 0);
					iVal = ValvinexImage.FileType.Jpeg;
				}

				regConnect.Close();
				return iVal;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				
				// Stores the enum's underlying int, which matches the two-step cast in the getter.
				regConnect.SetValue(strFileType, (int) value);

				regConnect.Close();
			}
		}
        //-----------------------------------------
		public string GetValue(string key)
		{
			RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
			
			string str = (string) (regConnect.GetValue(key));

			regConnect.Close();
			return str;

		}
        //-----------------------------------------
		public void SetValue(string key, string val)
		{
			RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				
			regConnect.SetValue(key, val);

			regConnect.Close();
		}
        //-----------------------------------------
		  
		public string ObjectName
		{
			// Only an empty string, as the constructor seeds, is replaced with the fallback
			// "Object". A missing value comes back as null, and a non-string value makes the cast
			// throw, since there is no catch here.
			get	
			{
				string oName;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				oName = (string) regConnect.GetValue(strObjectName);
				if(oName == "")
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strObjectName, "Object");

					oName = "Object";
				}
				
				regConnect.Close();
				return oName;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				regConnect.SetValue(strObjectName, value);

				regConnect.Close();
			}
		}

		/// <summary>
		/// Integer selection stored as a DWORD; a missing or non-DWORD value resets to 0.
		/// </summary>
		public int ObjectSel
		{
			get
			{
				int iVal;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);

				try
				{
					iVal = (int) regConnect.GetValue(strObjectSel);
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strObjectSel, 0);

					iVal = 0;
				}
				
				regConnect.Close();
				return iVal;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				regConnect.SetValue(strObjectSel, value);

				regConnect.Close();
			}
		}

		public int FocalLeng
		{
			// The fallback here is 2000. A fresh key already holds 800 from the constructor, so
			// this applies only once that value has been removed or replaced with another kind.
			get
			{
				int iVal;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);

				try
				{
					iVal = (int) regConnect.GetValue(strFocalLeng);
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strFocalLeng, 2000);

					iVal = 2000;
				}
				
				regConnect.Close();
				return iVal;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				regConnect.SetValue(strFocalLeng, value);

				regConnect.Close();
			}
		}

		/// <summary>
		/// Kept as text and parsed with the current culture. A missing value, which makes Parse
		/// receive null, unparsable text, or a DWORD that fails the string cast all fall back to
		/// 0.001, and the catch stores that as a string.
		/// </summary>
		public double Exposure
		{
			get
			{
				double dVal;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);

				try
				{
					dVal = Double.Parse((string) regConnect.GetValue(strExposure));
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strExposure, 0.001);

					dVal = 0.001;
				}
				
				regConnect.Close();
				return dVal;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				// Formatting to four decimals caps precision: 1.23456 is stored as "1.2346", and a
				// magnitude below 0.00005 such as 0.00004 is stored as "0.0000" and reads back as
				// 0.
				regConnect.SetValue(strExposure, value.ToString("F4"));

				regConnect.Close();
			}
		}

		/// <summary>
		/// Only a missing value triggers the fallback. An empty string is returned as is, and a
		/// non-string value makes the cast throw, since there is no catch.
		/// </summary>
		public string ImageDir
		{
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				string dir;

				dir = (string) regConnect.GetValue(strImageDir);
				if(dir == null)
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strImageDir, "c:\\Valvinex Images");
					dir = "c:\\Valvinex Images";
				}

				regConnect.Close();

				return dir;
			}
			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);

				regConnect.SetValue(strImageDir, value);

				regConnect.Close();
			}
		}

		/// <summary>
		/// The cast unboxes straight to the enum, which succeeds for the int DWORD the setter
		/// writes. Any other stored kind, or a missing value, lands in the catch and resets the
		/// setting to normal.
		/// </summary>
		public SaveOpType SaveType
		{
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				SaveOpType op;
				
				try
				{
					op = (SaveOpType)regConnect.GetValue(strSaveType);
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strSaveType, SaveOpType.normal);
					op = SaveOpType.normal;
				}
				regConnect.Close();
				return op;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);

				regConnect.SetValue(strSaveType, (int) value);
				
				regConnect.Close();
			}
		}

		/// <summary>
		/// The constructor does not seed this, so the first read on a new key writes "Not
		/// specified". ObsObjectName, SiteName, ObserverName, UserSetup and FilterName use the same
		/// missing-only fallback.
		/// </summary>
		public string TelescopeModel
		{
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				string model;

				model = (string)regConnect.GetValue(strTelescopeModel);
				if(model == null)
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strTelescopeModel, "Not specified");
					model = "Not specified";
				}

				regConnect.Close();
								
				return model;
			}
			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);

				regConnect.SetValue(strTelescopeModel, value);
				
				regConnect.Close();
			}
		}
		/// <summary>
		/// The constructor does not seed this; the first read stores 0 as a DWORD.
		/// </summary>
		public int TelescopeSize
		{
			get
			{
				int iVal;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);

				try
				{
					iVal = (int)regConnect.GetValue(strTelescopeSize);
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strTelescopeSize, 0);

					iVal = 0;
				}
	
				regConnect.Close();
				return iVal;
			}
			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);

				regConnect.SetValue(strTelescopeSize, value);
				
				regConnect.Close();
			}
		}
		public string ObsObjectName
		{
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				string name;

				name= (string)regConnect.GetValue(strObsObjectName);
				if(name == null)
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strObsObjectName, "Not specified");
					name = "Not specified";
				}

				regConnect.Close();
								
				return name;
			}
			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);

				regConnect.SetValue(strObsObjectName, value);
				
				regConnect.Close();
			}
		}
		public string SiteName
		{
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				string site;

				site= (string)regConnect.GetValue(strSiteName);
				if(site == null)
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strSiteName, "Not specified");
					site = "Not specified";
				}

				regConnect.Close();
								
				return site;
			}
			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);

				regConnect.SetValue(strSiteName, value);
				
				regConnect.Close();
			}
		}
		public string ObserverName
		{
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				string observer;

				observer= (string)regConnect.GetValue(strObserverName);
				if(observer == null)
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strObserverName, "Not specified");
					observer = "Not specified";
				}

				regConnect.Close();
								
				return observer;
			}
			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);

				regConnect.SetValue(strObserverName, value);
				
				regConnect.Close();
			}

		}
		public string UserSetup
		{
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				string userSetup;

				userSetup= (string)regConnect.GetValue(strUserSetup);
				if(userSetup == null)
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strUserSetup, "Not specified");
					userSetup = "Not specified";
				}

				regConnect.Close();
								
				return userSetup;
			}
			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);

				regConnect.SetValue(strUserSetup, value);
				
				regConnect.Close();
			}
		}
		/// <summary>
		/// The setter stores whatever string it is given, including an empty one, and later reads
		/// return that unchanged rather than the fallback.
		/// </summary>
		public string FilterName
		{
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);

				string filtName;

				filtName= (string)regConnect.GetValue(strFilterName);
				if(filtName == null)
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strFilterName, "Not specified");
					filtName = "Not specified";
				}

				regConnect.Close();
								
				return filtName;
			}
			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);

				regConnect.SetValue(strFilterName, value);
				
				regConnect.Close();
			}
		}
		/// <summary>
		/// Parsed from text like Exposure, falling back to 0.0 when the value is missing or
		/// unparsable; the constructor does not seed it.
		/// </summary>
		public double TempFeh
		{
			get
			{
				double dVal;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);

				try
				{
					dVal = Double.Parse((string) regConnect.GetValue(strTempFeh));
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strTempFeh, 0.0);

					dVal = 0.0;
				}
				
				regConnect.Close();
				return dVal;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				// One decimal place: 72.46 is written as "72.5" and reads back as 72.5.
				regConnect.SetValue(strTempFeh, value.ToString("F1"));

				regConnect.Close();
			}
		}
		/// <summary>
		/// The fallback is 1.0 when the value is missing or unparsable; the setter keeps two
		/// decimals, so 1.234 is stored as "1.23".
		/// </summary>
		public double AirMass
		{
			get
			{
				double dVal;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);

				try
				{
					dVal = Double.Parse((string) regConnect.GetValue(strAirMass));
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strAirMass, 1.0);

					dVal = 1.0;
				}
				
				regConnect.Close();
				return dVal;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				regConnect.SetValue(strAirMass, value.ToString("F2"));

				regConnect.Close();
			}

		}

		/// <summary>
		/// The constructor seeds this as a subfolder of the ImageDir default, but the two are
		/// stored independently, so changing ImageDir leaves DarkDir where it was.
		/// </summary>
		public string DarkDir
		{
			get
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				string dir;

				dir = (string) regConnect.GetValue(strDarkDir);
				if(dir == null)
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strDarkDir, "c:\\Valvinex Images\\Darks");
					dir = "c:\\Valvinex Images\\Darks";
				}

				regConnect.Close();

				return dir;
			}
			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);

				regConnect.SetValue(strDarkDir, value);

				regConnect.Close();
			}
		}
		/// <summary>
		/// Integer stored as a DWORD, with 1 as both the seeded value and the fallback.
		/// </summary>
		public int Com
		{
			get
			{
				int iVal;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);

				try
				{
					iVal = (int) regConnect.GetValue(strCom);
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strCom, 1);

					iVal = 1;
				}
				
				regConnect.Close();
				return iVal;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				regConnect.SetValue(strCom, value);

				regConnect.Close();
			}



		}
		/// <summary>
		/// Held as one space-separated string; the fallback has nine zero fields, and neither the
		/// getter nor the setter splits, counts or checks the fields.
		/// </summary>
		public string TimeLaps
		{
			get	
			{
				string tLapse;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				tLapse = (string) regConnect.GetValue(strTimeLaps);
				if(tLapse == null )
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strTimeLaps, "0 0 0 0 0 0 0 0 0");

					tLapse = "0 0 0 0 0 0 0 0 0";
				}
				
				regConnect.Close();
				return tLapse;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				regConnect.SetValue(strTimeLaps, value);

				regConnect.Close();
			}

		}
		public string ScopeServer
		{
			get	
			{
				string server;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);
				server = (string) regConnect.GetValue(strScopeServer);
				// The constructor does not seed this value, so on a new key the first read stores
				// the placeholder.
				if(server == null )
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					// The placeholder returned is also the value stored, so later reads agree.
					server = "Enter name or IP #";
					regConnect.SetValue(strScopeServer, server);
				}
				
				regConnect.Close();
				return server;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				regConnect.SetValue(strScopeServer, value);

				regConnect.Close();
			}

		}
		/// <summary>
		/// The constructor does not seed this, so on a new key the first read stores 5401 as a
		/// DWORD. It is a separate value from RemotePort, whose fallback is 5404.
		/// </summary>
		public int ScopePort
		{
			get	
			{
				int iVal;
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey);

				try
				{
					iVal = (int) regConnect.GetValue(strScopePort);
				}
				catch
				{
					regConnect.Close();
					regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
					regConnect.SetValue(strScopePort, 5401);

					iVal = 5401;
				}
				
				regConnect.Close();
				return iVal;
			}

			set
			{
				RegistryKey regConnect = Registry.CurrentUser.OpenSubKey(strRegKey, true);
				regConnect.SetValue(strScopePort, value);

				regConnect.Close();
			}

		}
	}
}
