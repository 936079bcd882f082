namespace ProgressDialog
{
	/// <summary>
	/// What BulkWorker reports its progress to, from its worker thread.
	/// </summary>
	public interface IProgressCallback
	{
		/// <summary>
		/// Starts the display, with a second bar when TwoStages is true.
		/// </summary>
		void Begin(bool TwoStages);
		void SetRange_Primary(int Minimum, int Maximum);
		void SetRange_Secondary(int Minimum, int Maximum);
		void SetCaption(string Text);
		void SetText(string Text);
		void Increment_Primary(int Value);
		void StepTo_Primary(int Value);
		void StepTo_Secondary(int Value);
		/// <summary>
		/// The number of bars: 2 after Begin(true), else 1.
		/// </summary>
		int Stages { get; }
		/// <summary>
		/// True once the user has asked to cancel.
		/// </summary>
		bool IsAborting { get; }
		/// <summary>
		/// Ends the display.
		/// </summary>
		void End();
	}
}
