using System;
namespace CalraVia.GalviVex.Model
{
	/// <summary>
	/// This class rappresents the event over parameters
	/// </summary>
	internal class Event
	{   
		#region Attr

		/// <summary>
		/// Value used when the condition value is not defined
		/// </summary>
		public const string ValueUndefined = "^^undefined^^";

		/// <summary>
		/// ID of the event
		/// </summary>
		private string _id = "";

		/// <summary>
		/// The Event Type
		/// </summary>
		private EventTypes _type;

		/// <summary>
		/// Priority of execution of the the event
		/// </summary>
		private int _priority = -1;

		/// <summary>
		/// The origin of the Event
		/// </summary>
		private string _origin = "";

		/// <summary>
		/// The parameter affected by the event
		/// </summary>
		private string _target = "";

		/// <summary>
		/// Value that unables the event until the origin has this value
		/// </summary>
		private string _conditionValue = ValueUndefined;

		/// <summary>
		/// Related to _condOperator
		/// Value that has to be in the parameter to be read
		/// For example if string is the _condOperator and Search
		/// value is "abc" the check will be IF(CurrentValue.Contains("abc")){//DO SOMETHING}
		/// </summary>
		private string _targetValue = "";

		/// <summary>
		/// Condition Operator
		/// </summary>
		private ConditionOperator _condOperator;

		/// <summary>
		/// Set to true if the target value is localized
		/// </summary>
		public bool TargetLocalize { get; set; }

		/// <summary>
		/// Use init flags in order to indentify events that have to be executed in framework mode or in runtime and can be both
		/// </summary>
		private EventStart _onlyOnInit;

		/// <summary>
		/// Indicates whether the event has to be repeated recursively
		/// </summary>
		public bool Recursive { get; set; }

		/// <summary>
		/// The entity id where to apply the event ~ used for dynamic grid
		/// </summary>
		private string _entityId = "";

		/// <summary>
		/// Indicates the maximum permitted cycle of the event form hyperlink base command
		/// </summary>
		public static int MaxCycle = 50;

		#endregion Attr

		#region Acc
		/// <summary>
		/// Accesor for the ID
		/// </summary>
		public string Id
		{
			get { return _id; }
			set { _id = value; }
		}

		/// <summary>
		/// Accesor for the priority
		/// </summary>
		public int Priority
		{
			get { return _priority; }
			set { _priority = value; }
		}

		/// <summary>
		/// Accesor for the origin
		/// </summary>
		public string Origin
		{
			get { return _origin; }
			set { _origin = value; }
		}

		/// <summary>
		/// Accesor for the target
		/// </summary>
		public string Target
		{
			get { return _target; }
			set { _target = value; }
		}

		/// <summary>
		/// Accesor for the _condOperator value
		/// </summary>
		internal ConditionOperator CondOperator
		{
			get { return _condOperator; }
			set { _condOperator = value; }
		}

		/// <summary>
		/// Accesor for the  ConditionValue
		/// </summary>
		public string ConditionValue
		{
			get { return _conditionValue; }
			set { _conditionValue = value; }
		}

		/// <summary>
		/// Accesor for the  TargetValue
		/// </summary>
		public string TargetValue
		{
			get { return _targetValue; }
			set { _targetValue = value; }
		}

		/// <summary>
		/// Accesor for the event type
		/// </summary>
		internal EventTypes Type
		{
			get { return _type; }
			set { _type = value; }
		}

		/// <summary>
		/// Accessor for OnlyOnInit flags
		/// </summary>
		public EventStart OnlyOnInit
		{
			get { return _onlyOnInit; }
			set { _onlyOnInit = value; }
		}

		/// <summary>
		/// Accesor for the _entityId
		/// </summary>
		public string EntityID
		{
			get { return _entityId; }
			set { _entityId = value; }
		}
		#endregion Acc

		#region Methods

		/// <returns>Returns true if the evet has to be run in framework mode </returns>
		public bool RunOnInit() 
		{
			bool ret = (this._onlyOnInit & EventStart.OnInit) == EventStart.OnInit;
			return ret;
		}

		/// <returns>Returns true if the evet has to be run in runtime mode </returns>
		public bool RunOnRuntime() 
		{
			bool ret = (this._onlyOnInit & EventStart.Runtime) == EventStart.Runtime;
			return ret;
		}

		#endregion Methods
	}
}
