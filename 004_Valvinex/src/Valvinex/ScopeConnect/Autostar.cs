/*
 * Controls a telescope mount by sending colon-prefixed, hash-terminated command strings through an
 * IScopeConnect port. Connect opens the port and sends three queries. From the replies it sets the
 * product, version, classic and guide flags that the other methods read. Slew, Guide, Focus and
 * HaltMovement return false until Connect succeeds, and send their commands through SendStrNR. A
 * timed slew starts a per-axis thread that sleeps and then calls HaltMovement, reading the halt
 * duration and direction fields that Slew set before starting it.
 */
namespace Valvinex.ScopeConnect
{
	using System;
	using System.Net.Sockets;
	using System.Windows.Forms;

	/// <summary>
	/// A class to control a Go-To Mount over Serial, TCP/IP, or UDP/IP
	/// </summary>
	public  class Autostar
	{
		bool remoteOn;

		public bool RemoteOn
		{
			get { return remoteOn; }
			set { 
				remoteOn = value;	
				// The setter writes through to Port, so Port must already be assigned when this
				// runs.
				Port.RemoteOn = value;
			}
		}
		public enum Direction { North, South, East, West, All };

		string prodStr = "";
		string verStr = "";
		string mount = "";
		string AutostarProdString = "Autostar";
		string LX200GPSProdString = "LX2001";
		IScopeConnect port;
		bool connected;
		bool doesGuide;
		bool multiSpeed;
		bool classic;
		int currentHorzSpeed = 1;
		int currentVertSpeed = 1;
		System.DateTime lastSpeedChange = System.DateTime.Now;
		System.TimeSpan spdChgDly = new System.TimeSpan(0, 0, 3);
		System.Threading.Thread vThrd = null;
		System.Threading.Thread hThrd = null;
		int vertHaltDur;
		int horzHaltDur;
		Direction vertHaltDir;
		Direction horzHaltDir;

		public Autostar()
		{
			// Port is assigned before RemoteOn because the RemoteOn setter dereferences Port.
			Port = new ScopeConnect();
			RemoteOn = false;
		}
		public IScopeConnect Port
		{
			get{ return port; }
			set{ port = value; }
		}

		public bool Connected
		{
			get { return connected; }
		}

		public string ProdStr
		{
			get { return prodStr; }
		}

		public string VerStr
		{
			get { return verStr; }
		}
		public bool DoesGuide
		{
			get { return doesGuide; }
		}

		public bool MultiSpeed
		{
			get { return multiSpeed; }
		}

		public bool Classic
		{
			get { return classic; }
		}

		public bool Connect(string address, ClientType type, int portNum)
		{
			// Clears the previous results so a failed attempt leaves no stale product, version or
			// connected state.
			prodStr = verStr = "";
			connected = false;
			int len;
			Result result;
			result = Port.Connect(address, type, portNum);
			System.Threading.Thread.Sleep(100);
			if (result == Result.OK)
			{
				len = 2;
				// Unless the reply is "Error", only the reply's last character is kept as the
				// mount code; the guide check later compares it to "P".
				Port.SendString("#\x06", out mount, ref len, 1000);
				if(mount != "Error"){
					mount = mount.Substring(mount.Length - 1);
				}
				len = 9;
				Port.SendString(":GVP#", out prodStr, ref len, 2000);
 				len = 6;
				Port.SendString(":GVN#", out verStr, ref len, 1000);
				prodStr = prodStr.TrimEnd('#');
				verStr = verStr.TrimEnd('#');
			}
			else
			{
				if(!RemoteOn){
					MessageBox.Show(String.Format("Connect Error: {0}", result), "Connect Error");
				}
				return false;
			}

			// If all three queries fail, no mount answered at all.
			if(prodStr == "Error" && verStr == "Error" && mount == "Error"){
				if(!RemoteOn){
					MessageBox.Show("Scope not found", "Connect Error");
				}
				return false;
			}

			// If the mount code answered but both version queries failed, the mount is treated as
			// a classic LX200. The classic flag later makes Slew send its commands once and lets
			// HaltMovement stop all four directions.
			if(prodStr == "Error" && verStr == "Error"){
				prodStr = "LX200";
				verStr = "Classic";
				classic = true;
			}
			else{
				classic = false;
			}
			if(prodStr == LX200GPSProdString)
				prodStr = "LX200 GPS";
			connected = true;
			try
			{
				// Decides guide support, for example Autostar version "31Ea" with mount "P" gives
				// 31 > 27, and LX200 GPS "2.0x" gives 2.0 > 1.7. Short-circuiting means only the
				// matching product's version is parsed.
				if ((prodStr == AutostarProdString && Int32.Parse(verStr.Substring(0, 2)) > 27 && mount == "P") || 
					(prodStr == "LX200 GPS" && Double.Parse(verStr.Substring(0, 3)) > 1.7) || 
					(prodStr == "RCX400" || prodStr == "MAXMOUNT" ))
				{
					doesGuide = true;  
				}
				else
				{
					doesGuide = false;
				}
			}
			catch
			{
				// Reached when parsing throws, such as a version string that is too short or not
				// numeric. For LX200 GPS, only the first digit is then tested, so "3" enables
				// guiding.
				try
				{
					if (prodStr == "LX200 GPS" && Int32.Parse(verStr.Substring(0, 1)) > 2)
					{
						doesGuide = true;  
					}
					else
					{
						doesGuide = false;
					}
				}
				catch
				{
					doesGuide = false;
				}
			}
			return true;
		}

		public void DisConnect()
		{
			Port.DisConnect();
			connected = false;
		}

		public bool Focus(bool inward, int speed, int dur)
		{
			if (!connected)
				return false;
			string str;
			// A speed below 2 selects slow, and inward gives "+", so Focus(true, 1, d) sends
			// ":FS#:F+#".
			str = String.Format(":F{0}#:F{1}#", (speed < 2 ? "S" : "F"), (inward? "+" : "-"));
			return SendStrNR(str);
		}

		public bool FocusHalt()
		{
			return SendStrNR(":FQ#");
		}

		public bool Slew(Direction dir, int speed, int dur)
		{
			if (!connected || dir == Direction.All)
				return false;
			string str;
			// Sends the direction and then the rate. On non-classic mounts the pair is sent a
			// second time.
			str = ":M" + dirStr(dir) + "#";
			if(!SendStrNR(str))
				return false;
			str = spdStr(speed);
			if(!SendStrNR(str))
				return false;

			if (!classic)
			{
				str = ":M" + dirStr(dir) + "#";
				if(!SendStrNR(str))
					return false;
				str = spdStr(speed);
				if(!SendStrNR(str))
					return false;
			}

			// Records the last speed per axis; HaltMovement resets the stopped axis back to 1.
			if ((dir == Direction.East || dir == Direction.West)  &&  currentHorzSpeed != speed)
			{
				currentHorzSpeed = speed;
				lastSpeedChange = System.DateTime.Now;
			}
			else if ((dir == Direction.North || dir == Direction.South)  &&  currentVertSpeed != speed)
			{
				currentVertSpeed = speed;
				lastSpeedChange = System.DateTime.Now;
			}

			// dur is in milliseconds, because the halt threads pass it to Thread.Sleep.
			if(dur <= 0){
				//no halt pending - return now
				return true;
			}else{
				// if not already running start halt thread
				switch(dir)
				{
				case Direction.East:
				case Direction.West:
					// While a halt thread for this axis is still sleeping, no new one starts, so
					// the earlier duration and direction stand.
					if(hThrd == null || !hThrd.IsAlive)
					{
						horzHaltDur = dur;
						horzHaltDir = dir;
						hThrd = new System.Threading.Thread(new System.Threading.ThreadStart(this.horzHaltThread));
						hThrd.Start();	// start thread to halt scope after dur
					}
					break;
				case Direction.North:
				case Direction.South:
					if(vThrd == null || !vThrd.IsAlive)
					{
						vertHaltDur = dur;
						vertHaltDir = dir;
						vThrd = new System.Threading.Thread(new System.Threading.ThreadStart(this.vertHaltThread));
						vThrd.Start();	// start thread to halt scope after dur
					}
					break;
				}
			}
			return true;
		}

		public void vertHaltThread()
		{
			System.Threading.Thread.Sleep(vertHaltDur);
			HaltMovement(vertHaltDir);
		}
		public void horzHaltThread()
		{
			System.Threading.Thread.Sleep(horzHaltDur);
			HaltMovement(horzHaltDir);
		}

		/// <summary>
		/// With doesGuide set, both axes go in one string; for example, North 300 and East 0 gives
		/// ":Mgn300#". Otherwise it falls back to speed-1 slews for durations over 200 or negative.
		/// A classic mount moves only the longer axis, with ties going to horizontal.
		/// </summary>
		public bool Guide(Direction vDir, int vDur, Direction hDir, int hDur)
		{
			string str = "";
			if (!connected)
				return false;
			if(doesGuide){
				if (vDur > 0)
					str = ":Mg" + dirStr(vDir) + vDur.ToString() + "#";
				if (hDur > 0)
					str = str + ":Mg" + dirStr(hDir) + hDur.ToString() + "#";
				return SendStrNR(str);
			}
			else{
				if(hDur > 200 || hDur < 0)
					if(!classic || hDur >= vDur)
						Slew(hDir, 1, hDur);
				if(vDur > 200 || vDur < 0)
					if(!classic || vDur > hDur)
						Slew(vDir, 1, vDur);
				return true;
			}
		}

		int calSpeed(int dur)
		{
			if(dur < 9000)
				return 1;
			return 2;
		}

		public bool HaltMovement(Direction dir)
		{
			string str;
			if (!connected)
				return false;
			// Non-classic mounts get ":Q#" for All, because dirStr returns an empty string for
			// All.
			if(classic && dir == Direction.All){
				str = ":Qn#:Qe#:Qw#:Qs#";
				currentHorzSpeed = currentVertSpeed = 1;
			}else{
				if(dir == Direction.North || dir == Direction.South || dir == Direction.All)
					currentVertSpeed = 1;
				if(dir == Direction.East || dir == Direction.West || dir == Direction.All)
					currentHorzSpeed = 1;
				str = ":Q" + dirStr(dir) + "#";
			}
			return SendStrNR(str);
		}
		
		private string spdStr(int spd)
		{
			string rate = "";
			if(spd < 5)
				rate = ":RG#";
			else if(spd < 6)
				rate = ":RC#";
			else if(spd < 9)
				rate = ":RM#";
			else
				rate = ":RS#";
			// The range prefix comes from spd, and the number is clamped to 1 outside 1 to 9. For
			// example, 7 gives ":RM#:R7#", and 12 gives ":RS#:R1#".
			return String.Format("{1}:R{0}#",  (spd > 0 && spd < 10 ? spd : 1), rate);
		}

		private string dirStr(Direction dir)
		{
			switch (dir)
			{
				case Direction.North: 
				return "n";
				case Direction.South: 
				return "s";
				case Direction.East: 
				return "e";
				case Direction.West: 
				return "w";
				case Direction.All: 
				return "";
				default: 
				return "";
			}
		}

		/// <summary>
		/// Passes a length of 0 and a 100 ms timeout, and counts only Result.OK as success.
		/// </summary>
		private bool SendStrNR(string sndStr)
		{
			int len = 0;
			string rtnStr;
			if(port.SendString(sndStr, out rtnStr, ref len, 100) == Result.OK)
				return true;
			return false;
		}
	}
}
