namespace CalraVia.GalviVex.Model
{
	/// <summary>
	/// This class represents a configuration Parameter
	/// </summary>
	internal class Parameter : ModelEntity
	{
		#region Attr

		/// <summary>
		/// Defines the default trackBar step
		/// </summary>
		public const int TrackBarDefaultStep = 1;

		/// <summary>
		/// The step of the parameter trackBar
		/// </summary>
		private int _trackBarStep = TrackBarDefaultStep;

		/// <summary>
		/// The ratio value of string and number tha that may be stored inside the TrackBar and ParameterManager
		/// Example use Case: Equalizer
		///	Control within -3 dB to +3 dB with decimal step = 0.5. It means 0.1 in the numbers.
		/// I need to transform “-3.0, -2.5, -2, -1.5, -1, -0.5, 0 “+0.5, +1, +1.5, +2, +2.5, +3” to “-0.3, -0.25, -0.2, -0.15, -0.1, -0.5, 0 “+0.5, +1, +1.5, +2, +2.5, +3
		/// The lower ratio value is 10
		/// </summary>
		private float _trackBarValueStringRatio = 1.0f;

		/// <summary>
		/// The min possible trackBar value
		/// </summary>
		private int _trackBarMin = -1;

		/// <summary>
		/// The max possible trackBarValue
		/// </summary>
		private int _trackBarMax = -1;

		/// <summary>
		/// Static var to increase the id of the parameter according to the inserted order
		/// </summary>
		private static int _parameterCounter;

		#endregion Attr

		#region Acc
		/// <returns>The progressive id of the parameter</returns>
		private static int GetNextID()
		{
			return ++_parameterCounter;
		}

		/// <summary>
		/// ID of Category containing the parameter
		/// </summary>
		internal string IdCat
		{
			get;
			set;
		}

		/// <summary>
		/// The computed status of the parameter
		/// </summary>
		internal bool IsComputed
		{
			get;
			set;
		}

		/// <summary>
		/// The object storing the computation information
		/// </summary>
		internal ComputedInfo ComputedInfo
		{
			get;
			set;
		}

		/// <summary>
		/// The node of the configuration structure linked to this entity
		/// </summary>
		internal string LinkedNodeId
		{
			get;
			set;
		}

		/// <summary>
		/// The progressive index related to the inserting order of the parameter
		/// </summary>
		internal int Progr
		{
			get;
			set;
		}

		/// <summary>
		/// Set the unique ID identifying the Parameter
		/// </summary>
		internal void SetProgr()
		{
			Progr = GetNextID();
		}

		/// <summary>
		/// The step of the parameter trackBar with accessor
		/// </summary>
		public int TrackBarStep
		{
			get { return _trackBarStep; }
			set { _trackBarStep = value; }
			}

		/// <summary>
		/// Accessor to the ratio value of strings and numbers in trackBar
		/// </summary>
		public float TrackBarTextValueRatio
		{
			get { return _trackBarValueStringRatio; }
			set { _trackBarValueStringRatio = value; }
		}

		/// <summary>
		/// The min value of the trackBar with accessor
		/// </summary>
		public int TrackBarMin
		{
			get { return _trackBarMin; }
			set { _trackBarMin = value; }
		}

		/// <summary>
		/// The maximum value of the trackBar with accessor
		/// </summary>
		public int TrackBarMax
		{
			get { return _trackBarMax; }
			set { _trackBarMax = value; }
		}

		/// <summary>
		/// Indicates if trackBar value is to be shown as percentage
		/// </summary>
		public bool TrackBarIsPercentage { get; set; }

		#endregion Acc

		#region Constructors
		/// <summary>
		/// The Constructor
		/// </summary>
		public Parameter()
		{
			SetProgr();
			IsComputed = false;
			IdCat = string.Empty;
			LinkedNodeId = string.Empty;
			Progr = -1;
		}
		#endregion Constructors
	}
}
