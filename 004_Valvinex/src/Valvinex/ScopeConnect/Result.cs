/*
 * Status codes that IScopeConnect methods return to report how a call ended.
 */
using System.Windows.Forms;
using System.Net.Sockets;

namespace Valvinex.ScopeConnect
{
    public enum Result{OK, ServerNotFound, NotConnected, PasswordRejected, Locked, Timeout}
}
