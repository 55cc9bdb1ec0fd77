using System;
using System.Windows.Forms;

namespace Valvinex.Imager
{
	/// <summary>
	/// Control dialog of a DSI imager, opened by DSI.ControlDialog: shows the camera's identity,
	/// temperature and photon transfer results, and sets its name, exposure, gain, offset, high
	/// gain, readout delay, dark temperature tolerance and, on chips that can, 2x2 binning.
	/// updateStatus and RRLdelay may be called from the imaging thread.
	/// </summary>
	public class DSIControlDialog : Form
	{
		public bool binCapable;

		private DSI dsiImager;
		private bool updating;
		private readonly Label statusLabel = new Label();
		private readonly TextBox nameBox = new TextBox();
		private readonly NumericUpDown exposureBox = new NumericUpDown();
		private readonly NumericUpDown gainBox = new NumericUpDown();
		private readonly NumericUpDown offsetBox = new NumericUpDown();
		private readonly CheckBox highGainBox = new CheckBox();
		private readonly NumericUpDown readoutDelayBox = new NumericUpDown();
		private readonly NumericUpDown darkTempBox = new NumericUpDown();
		private readonly CheckBox binnedBox = new CheckBox();

		public DSIControlDialog()
		{
			TableLayoutPanel table = new TableLayoutPanel();
			table.ColumnCount = 2;
			table.AutoSize = true;
			table.Padding = new Padding(8);
			statusLabel.AutoSize = true;
			table.Controls.Add(statusLabel);
			table.SetColumnSpan(statusLabel, 2);
			setRange(exposureBox, 0.0001m, 3600, 4);
			setRange(gainBox, 0, 1, 3);
			setRange(offsetBox, 0, 1, 3);
			setRange(readoutDelayBox, 0, 100, 0);
			setRange(darkTempBox, 0, 50, 1);
			addRow(table, "Name", nameBox);
			addRow(table, "Exposure (s)", exposureBox);
			addRow(table, "Gain", gainBox);
			addRow(table, "Offset", offsetBox);
			addRow(table, "High gain", highGainBox);
			addRow(table, "Readout delay", readoutDelayBox);
			addRow(table, "Dark temp. range", darkTempBox);
			addRow(table, "Binning 2x2", binnedBox);
			Controls.Add(table);
			AutoSize = true;
			AutoSizeMode = AutoSizeMode.GrowAndShrink;
			FormBorderStyle = FormBorderStyle.FixedToolWindow;

			nameBox.Leave += delegate { if (!updating) dsiImager.Name = nameBox.Text; };
			exposureBox.ValueChanged += delegate { if (!updating) dsiImager.ExposureTime = (double)exposureBox.Value; };
			gainBox.ValueChanged += delegate { if (!updating) dsiImager.Gain = (double)gainBox.Value; };
			offsetBox.ValueChanged += delegate { if (!updating) dsiImager.Offset = (double)offsetBox.Value; };
			highGainBox.CheckedChanged += delegate { if (!updating) dsiImager.HighGain = highGainBox.Checked; };
			readoutDelayBox.ValueChanged += delegate { if (!updating) dsiImager.ReadoutDelay = (int)readoutDelayBox.Value; };
			darkTempBox.ValueChanged += delegate { if (!updating) dsiImager.DarkTempDelta = (double)darkTempBox.Value; };
			binnedBox.CheckedChanged += delegate
			{
				if (!updating)
					dsiImager.ExpMode = binnedBox.Checked ? Dsi.DsiExposureMode.Binned : Dsi.DsiExposureMode.Normal;
			};
		}

		public DSI DsiImager
		{
			get { return dsiImager; }
			set
			{
				dsiImager = value;
				updateStatus();
			}
		}

		/// <summary>
		/// A user's close hides the dialog, so that DSI.ControlDialog can show it again.
		/// </summary>
		protected override void OnFormClosing(FormClosingEventArgs e)
		{
			base.OnFormClosing(e);
			if (e.CloseReason == CloseReason.UserClosing)
			{
				e.Cancel = true;
				Hide();
			}
		}

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			updateStatus();
		}

		/// <summary>
		/// Shows the imager's current state.
		/// </summary>
		public void updateStatus()
		{
			if (InvokeRequired)
			{
				BeginInvoke((MethodInvoker)updateStatus);
				return;
			}
			if (dsiImager == null)
				return;
			statusLabel.Text = String.Format("Serial: {0:X}\nCCD: {1}\nFirmware: {2}\nTemperature: {3:F1} C\nPTC gain: {4}  noise: {5}  at {6} C",
				dsiImager.SerialNum, dsiImager.CCDNumber, dsiImager.Version, dsiImager.CCDTemp,
				dsiImager.readPTCGain(), dsiImager.readPTCNoise(), dsiImager.readPTCTemp());
			updating = true;
			nameBox.Text = dsiImager.Name;
			exposureBox.Value = clamp(exposureBox, dsiImager.ExposureTime);
			gainBox.Value = clamp(gainBox, dsiImager.Gain);
			offsetBox.Value = clamp(offsetBox, dsiImager.Offset);
			highGainBox.Checked = dsiImager.HighGain;
			darkTempBox.Value = clamp(darkTempBox, dsiImager.DarkTempDelta);
			binnedBox.Enabled = binCapable;
			binnedBox.Checked = dsiImager.ExpMode == Dsi.DsiExposureMode.Binned;
			updating = false;
			RRLdelay();
		}

		/// <summary>
		/// Shows the readout delay in use, which follows the exposure time.
		/// </summary>
		public void RRLdelay()
		{
			if (InvokeRequired)
			{
				if (IsHandleCreated)
					BeginInvoke((MethodInvoker)RRLdelay);
				return;
			}
			updating = true;
			readoutDelayBox.Value = clamp(readoutDelayBox, dsiImager.ReadoutDelay);
			updating = false;
		}

		private static void setRange(NumericUpDown box, decimal min, decimal max, int decimals)
		{
			box.Minimum = min;
			box.Maximum = max;
			box.DecimalPlaces = decimals;
			box.Increment = decimals == 0 ? 1 : 0.1m;
		}

		private static decimal clamp(NumericUpDown box, double value)
		{
			return Math.Max(box.Minimum, Math.Min(box.Maximum, (decimal)value));
		}

		private static void addRow(TableLayoutPanel table, string text, Control control)
		{
			Label label = new Label();
			label.Text = text;
			label.AutoSize = true;
			label.Anchor = AnchorStyles.Left;
			table.Controls.Add(label);
			table.Controls.Add(control);
		}
	}
}
