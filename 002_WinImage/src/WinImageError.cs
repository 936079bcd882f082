namespace WinImage
{
	/// <summary>
	/// Provides access to detailed information about the last error to occur in the operation of the component.
	/// </summary>
	public class WinImageError
	{
		#region Enums
		/// <summary>
		/// None is the state before any error; it is never set back to None after a later success.
		/// </summary>
		public enum EType { None, InvalidData, InvalidOperation, Other}
		#endregion
		#region Constructors
		internal WinImageError()
		{
			ErrCause = "";
			ErrSource = "";
			ErrType = EType.None;
		}
		#endregion
		#region Members
		private EType ErrType;
		private string ErrCause;
		private string ErrSource;
		#endregion
		#region Properties
		public string ErrorCause
		{
			get
			{
				return ErrCause;
			}
			internal set
			{
				ErrCause = value;
			}
		}

		public string ErrorSource
		{
			get
			{
				return ErrSource;
			}
			internal set
			{
				ErrSource = value;
			}
		}

		public EType ErrorType
		{
			get
			{
				return ErrType;
			}
			internal set
			{
				ErrType = value;
			}
		}
		#endregion
	}
}
