/*
 * Declares the contract that scope server clients implement: connect by address and client type,
 * exchange command strings, disconnect, and report connection and remote state.
 */
using System;
using System.Windows.Forms;
using System.Net.Sockets;

namespace Valvinex.ScopeConnect
{
    public enum ClientType {Map, Handbox, Guider, Dome, DomePort}

	#region IScopeConnect interface
	/// <summary>
	/// Interface for ScopeServer connection communications
	/// </summary>
	public interface IScopeConnect
	{
		Result Connect(string address, ClientType type, int ipPort);
		Result SendString(string cmd, out string resp, ref int recCnt, int timeout);
		Result DisConnect();
		bool Connected{get;}
        Boolean RemoteOn { get; set; }
	}
	#endregion
}
