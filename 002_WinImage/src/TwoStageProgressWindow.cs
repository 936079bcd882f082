using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;

namespace ProgressDialog
{
	/// <summary>
	/// A progress window with a primary bar (the items) and a secondary bar (the current item). Its
	/// IProgressCallback members are called from a worker thread, possibly before ShowDialog has made
	/// the window: each waits for the window and runs on the window's own thread. End closes the
	/// window, so ShowDialog returns; Cancel or closing the window only asks the worker to abort.
	/// </summary>
	public class TwoStageProgressWindow : Form, IProgressCallback
	{
		private readonly Label lblText = new Label();
		private readonly ProgressBar pbPrimary = new ProgressBar();
		private readonly ProgressBar pbSecondary = new ProgressBar();
		private readonly Button btnCancel = new Button();
		private readonly ManualResetEvent mreLoaded = new ManualResetEvent(false);
		private volatile bool bAborting;
		private volatile bool bEnded;
		private int iStages = 1;

		public TwoStageProgressWindow()
		{
			Text = "Progress";
			ClientSize = new Size(400, 150);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterScreen;
			lblText.SetBounds(10, 10, 380, 45);
			pbPrimary.SetBounds(10, 60, 380, 20);
			pbSecondary.SetBounds(10, 85, 380, 20);
			btnCancel.SetBounds(160, 115, 80, 25);
			btnCancel.Text = "Cancel";
			btnCancel.Click += delegate { bAborting = true; };
			Controls.AddRange(new Control[] { lblText, pbPrimary, pbSecondary, btnCancel });
			Load += delegate { mreLoaded.Set(); };
			FormClosing += delegate (object sender, FormClosingEventArgs e)
			{
				// Until End, closing is a request to abort; the worker then calls End.
				if (!bEnded)
				{
					bAborting = true;
					e.Cancel = true;
				}
			};
		}

		private void OnWindow(MethodInvoker Action)
		{
			mreLoaded.WaitOne();
			Invoke(Action);
		}

		public void Begin(bool TwoStages)
		{
			iStages = TwoStages ? 2 : 1;
			OnWindow(delegate { pbSecondary.Visible = TwoStages; });
		}

		public void SetRange_Primary(int Minimum, int Maximum)
		{
			OnWindow(delegate { pbPrimary.Minimum = Minimum; pbPrimary.Maximum = Maximum; });
		}

		public void SetRange_Secondary(int Minimum, int Maximum)
		{
			OnWindow(delegate { pbSecondary.Minimum = Minimum; pbSecondary.Maximum = Maximum; });
		}

		public void SetCaption(string Text)
		{
			OnWindow(delegate { this.Text = Text; });
		}

		public void SetText(string Text)
		{
			OnWindow(delegate { lblText.Text = Text; });
		}

		public void Increment_Primary(int Value)
		{
			OnWindow(delegate { pbPrimary.Increment(Value); });
		}

		public void StepTo_Primary(int Value)
		{
			OnWindow(delegate { pbPrimary.Value = Value; });
		}

		public void StepTo_Secondary(int Value)
		{
			OnWindow(delegate { pbSecondary.Value = Value; });
		}

		public int Stages
		{
			get { return iStages; }
		}

		public bool IsAborting
		{
			get { return bAborting; }
		}

		public void End()
		{
			bEnded = true;
			OnWindow(Close);
		}
	}
}
