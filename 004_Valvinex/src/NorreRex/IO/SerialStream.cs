using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace NorreRex.IO
{
	/// <summary>
	/// A serial port opened as a device file. The port name is used as the path, so "COM1" is
	/// reached through a link of that name in the working directory. A reader thread collects
	/// what arrives, so Read can keep to the read timeouts; it waits for data with poll in short
	/// steps, so that Close can stop it before the port is opened again. The line settings are
	/// applied with stty. A port that fails to open stays Closed, with a message unless RemoteOn.
	/// </summary>
	public class SerialStream
	{
		public enum FlowControl { None, XOnXOff, Hardware }
		public enum Parity { None, Odd, Even, Mark, Space }
		public enum StopBits { One, OneAndHalf, Two }

		private readonly FileAccess access;
		private string portName;
		private FileStream input;
		private FileStream output;
		private SerialTimeouts timeouts;
		private readonly Queue<byte> received = new Queue<byte>();
		private Thread reader;

		[StructLayout(LayoutKind.Sequential)]
		private struct PollFd { public int Fd; public short Events; public short Revents; }

		[DllImport("libc", SetLastError = true)]
		private static extern int poll(ref PollFd fd, uint count, int timeout);

		public bool RemoteOn { get; set; }

		public SerialStream(string port, FileAccess access, bool remoteOn)
		{
			this.access = access;
			RemoteOn = remoteOn;
			Open(port);
		}

		public bool Closed
		{
			get { return input == null && output == null; }
		}

		public void Open(string port)
		{
			Close();
			portName = port;
			try
			{
				if (access != FileAccess.Write)
					input = new FileStream(port, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1);
				if (access != FileAccess.Read)
					output = new FileStream(port, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1);
			}
			catch (Exception e)
			{
				Close();
				if (!RemoteOn)
					MessageBox.Show(String.Format("Cannot open {0}\n{1}", port, e.Message), "Serial Port Error");
				return;
			}
			if (input != null)
			{
				FileStream stream = input;
				reader = new Thread(() => ReadLoop(stream));
				reader.IsBackground = true;
				reader.Start();
			}
		}

		public void Close()
		{
			FileStream oldInput, oldOutput;
			lock (received)
			{
				oldInput = input;
				oldOutput = output;
				input = output = null;
				received.Clear();
				Monitor.PulseAll(received);
			}
			// The reader sees within one poll step that its stream is closed and stops, so nothing
			// of this stream reads from the port after Close.
			if (reader != null && reader != Thread.CurrentThread)
				reader.Join();
			reader = null;
			if (oldInput != null)
				oldInput.Dispose();
			if (oldOutput != null)
				oldOutput.Dispose();
		}

		/// <summary>
		/// The values mean what Windows gives them: the read total timeout is the multiplier
		/// times the count asked for plus the constant, in milliseconds, and the interval is the
		/// longest gap allowed between two bytes once the first has come.
		/// </summary>
		public void SetTimeouts(int readInterval, int readMultiplier, int readConstant, int writeMultiplier, int writeConstant)
		{
			timeouts = new SerialTimeouts(readInterval, readMultiplier, readConstant, writeMultiplier, writeConstant);
		}

		public void SetPortSettings(int baud, FlowControl flow, Parity parity, byte dataBits, StopBits stopBits)
		{
			if (Closed)
				return;
			string args = String.Format("-F {0} {1} cs{2} {3}parenb {4}parodd {5}cmspar {6}cstopb {7}crtscts {8}ixon {8}ixoff raw -echo",
				portName, baud, dataBits,
				parity == Parity.None ? "-" : "",
				parity == Parity.Odd || parity == Parity.Mark ? "" : "-",
				parity == Parity.Mark || parity == Parity.Space ? "" : "-",
				stopBits == StopBits.One ? "-" : "",
				flow == FlowControl.Hardware ? "" : "-",
				flow == FlowControl.XOnXOff ? "" : "-");
			string error;
			try
			{
				Process stty = Process.Start(new ProcessStartInfo("stty", args) { UseShellExecute = false, RedirectStandardError = true });
				error = stty.StandardError.ReadToEnd();
				stty.WaitForExit();
				if (stty.ExitCode == 0)
					return;
			}
			catch (Exception e)
			{
				error = e.Message;
			}
			if (!RemoteOn)
				MessageBox.Show(String.Format("Cannot set up {0}\n{1}", portName, error), "Serial Port Error");
		}

		public void Write(string data)
		{
			if (output == null)
				return;
			byte[] bytes = Encoding.ASCII.GetBytes(data);
			output.Write(bytes, 0, bytes.Length);
			output.Flush();
		}

		/// <summary>
		/// Returns the number of characters read, at most count, within the read timeouts. When
		/// nothing has come, data is "Error", as the network client gives it.
		/// </summary>
		public int Read(out string data, int count)
		{
			StringBuilder sb = new StringBuilder();
			int total = timeouts.ReadTotalTimeoutMultiplier * count + timeouts.ReadTotalTimeoutConstant;
			DateTime deadline = DateTime.Now.AddMilliseconds(total);
			DateTime lastByte = DateTime.MaxValue;
			lock (received)
			{
				while (sb.Length < count)
				{
					if (received.Count > 0)
					{
						sb.Append((char)received.Dequeue());
						lastByte = DateTime.Now;
						continue;
					}
					// No total timeout set means waiting until the count has come.
					DateTime until = total > 0 ? deadline : DateTime.MaxValue;
					if (sb.Length > 0 && timeouts.ReadIntervalTimeout > 0 && lastByte.AddMilliseconds(timeouts.ReadIntervalTimeout) < until)
						until = lastByte.AddMilliseconds(timeouts.ReadIntervalTimeout);
					if (input == null || until <= DateTime.Now)
						break;
					Monitor.Wait(received, until == DateTime.MaxValue ? Timeout.Infinite : (int)Math.Ceiling((until - DateTime.Now).TotalMilliseconds));
				}
			}
			data = sb.Length > 0 ? sb.ToString() : "Error";
			return sb.Length;
		}

		private void ReadLoop(FileStream stream)
		{
			byte[] buffer = new byte[256];
			try
			{
				int n = 1;
				PollFd fd = new PollFd { Fd = (int)stream.SafeFileHandle.DangerousGetHandle(), Events = 1 };
				while (n > 0 && stream == input)
				{
					if (poll(ref fd, 1, 100) <= 0)
						continue;
					n = stream.Read(buffer, 0, buffer.Length);
					lock (received)
					{
						// Bytes that a closed stream still delivers are dropped.
						if (stream != input)
							return;
						for (int i = 0; i < n; i++)
							received.Enqueue(buffer[i]);
						Monitor.PulseAll(received);
					}
				}
			}
			catch (Exception)
			{
			}
		}
	}
}
