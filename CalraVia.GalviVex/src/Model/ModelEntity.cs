/*
 * Base class for model parameters. It holds a parameter's display, validation, list and plugin
 * settings alongside its string value. The Value setter stores blank text unchanged for optional
 * entries, sets RunEvent when the text changes, and normalizes integers for Int and NumericRange
 * types. List members can be cycled or relocalized, and ResetToDefault restores the default value
 * and refreshes plugin values.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using CalraVia.GalviVex.Model;

using CalraVia.Core;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Plugins.Common.Reflection;
using CalraVia.GUI.Plugins.Common; 
using System.Xml;
using CalraVia.GalviVex.StaticGrid.Converter;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Managers;


namespace CalraVia.GalviVex.Model
{
	internal abstract class ModelEntity
	{
		internal string PluginTypeString { get; set; }
		internal PluginInstance PluginInstance { get; set; }

		internal string Dir { get; set; }
		internal string Id { get; set; }
		internal ModelEntityType Type { get; set; }
		internal string Tag { get; set; }
		internal string TagComm { get; set; }
		internal bool LocalizeTag { get; set; }

		private string _leaf = "";
		internal string Leaf
		{
			get { return _leaf; }
			set { _leaf = value; }
		}

		internal string DefaultValue { get; set; }
		internal int Order { get; set; }
		internal bool ReadOnly { get; set; }
		internal bool RunEvent { get; set; }
		internal bool Mandatory { get; set; }
		internal bool Modified { get; set; }

		
		private bool _enabled = true;
		internal bool Enabled
		{
			get { return _enabled; }
			set { _enabled = value; }
		}

		private bool _visible = true;
		internal bool Visible
		{
			get { return _visible; }
			set { _visible = value; }
		}

		private EntityStatus _parameterStatus;
		internal EntityStatus ParameterStatus
		{
			get { return _parameterStatus; }
			set { _parameterStatus = value; }
		} 		

		internal ValidityItem FormalValidity { get; set; }
		internal XmlNode PluginNode { get; set; }
		internal PluginManagerBase Plugin { get; set; }
		

		internal ModelEntity()
		{
			ReadOnly = false;
			Leaf = string.Empty;
			Mandatory = false;
			Modified = false;
			Enabled = true;
			Visible = true;
			ParameterStatus = EntityStatus.Ok;
			RegExp = string.Empty;
			// RegExpMsg starts as a message key rather than the empty text its field initializer
			// gives.
			RegExpMsg = "regExp.defaultErr";
			RunEvent = false;
			Dir = null;
		}
		internal bool IsPlugin()
		{
			return Type == ModelEntityType.Plugin;
		}

		/// <summary>
		/// The setter ignores its value. The text always comes from the attached plugin, or is
		/// empty when no plugin is attached.
		/// </summary>
		internal string PluginDescription
		{
			get 
			{
				if (Plugin == null)
					return "";

				return Plugin.GetDescription(); 
			}
			set
			{
			}
		}

		internal Range Range { get; set; }

		private string _regex = "";
		internal string RegExp
		{
			get { return _regex; }
			set { _regex = value; }
		}

		private string _regExpMsg = "";		
		internal string RegExpMsg
		{
			get { return _regExpMsg; }
			set { _regExpMsg = value; }
		}

		private List<ListItem> _list = new List<ListItem>();
		internal List<ListItem> List	
		{
			get { return _list; }
			set { _list = value; }
		}
		
		internal EditorScenarioInfo EditorScenario	{ get; set;	}
		private List<string> _idImgList = new List<string>();
		internal List<string> IdImgList
		{
			get { return _idImgList; }
			set { _idImgList = value; }
		}

		private string _value = "";
		[TypeConverter(typeof(ParamsMgrConverter))]
		public string Value
		{
			get { return _value; }
			set
			{
				// Blank text such as "  " on an optional entry is stored exactly as given and does
				// not set RunEvent.
				if (value.Trim().Equals("") && !Mandatory)
				{
					_value = value;
					return;
				}

				// Any difference from the stored text sets RunEvent; this setter never clears it.
				if (!_value.Equals(value))
					RunEvent = true;

				// For Int and NumericRange, text that parses is re-rendered as an int, so " 007"
				// becomes "7"; text that does not parse is kept as given. Other types store the
				// text unchanged.
				string modValue = value;
				int newValue;
				switch (Type)
				{
					case ModelEntityType.Int:
						if (int.TryParse(value, out newValue))
							modValue = newValue.ToString();
						else
							modValue = value;
						break;
					case ModelEntityType.NumericRange:
						modValue = (int.TryParse(value, out newValue) ? newValue.ToString() : value);
						break;
					case ModelEntityType.EditorScenari:
						break;
					case ModelEntityType.TrackBar:
						break;
				}
				_value = modValue;

			}
		}
		/// <summary>
		/// This overload localizes the new item at once, while the overload with explicit text adds
		/// its item without localizing.
		/// </summary>
		internal void AddListItem(string tag, string value, bool localizable, string img)
		{
			ListItem item = new ListItem(tag, value, localizable, img);
			item.Localize();
			List.Add(item);
		}

		internal void AddListItem(string tag, string text, string value, bool localizable, string img)
		{
			ListItem item = new ListItem(tag, text, value, localizable, img);
			List.Add(item);
		}

		internal void SetRange(int min, int max)
		{
			Range = new Range(min, max);
		}

		
		/// <summary>
		/// Null Tag gives null. Otherwise the tag is returned as it is, or is used as a
		/// localization key when LocalizeTag is set. GetComment applies the same rule to TagComm.
		/// </summary>
		internal string GetDescription()
		{
			if (Tag == null)
				return null;

			if (!LocalizeTag)
				return Tag;
			
			return Localize.GetString(Tag);
		}

		internal string GetComment()
		{
			if (TagComm == null)
				return null;

			if (LocalizeTag)
				return Localize.GetString(TagComm);

			return TagComm;
		}

		internal bool HasToBeLocalizad()
		{
			return Type == ModelEntityType.String;
		}

		internal void ResetToDefault()
		{
			// The default goes through the Value setter, so normalization and RunEvent still
			// apply. Plugin entries then recompute their value.
			Value = DefaultValue;
			if (Type == ModelEntityType.Plugin)
				PluginManager.SetPluginValue(this);
		}

		/// <summary>
		/// Moves to the item after the one whose value equals the current value, wrapping to the
		/// first; for example, with values A, B, C and current C, the new value is A. Returns false
		/// for an empty list, for a current value not in the list, or on any exception. The new
		/// value is set through the Value setter.
		/// </summary>
		internal bool IncrementValue()
		{
			try
			{
				if (List == null)
					return false;

				if (List.Count == 0)
					return false;

				string currentValue = Value;
				string newValue = null;
				int listSize = List.Count;

				for (int i = 0; i < listSize; ++i)
				{
					if (List[i].Value.Equals(currentValue))
					{
						if (i == listSize - 1)
						{
							newValue = List[0].Value;
							break;
						}
						else
						{
							newValue = List[i + 1].Value;
							break;
						}
					}

				}
				if (newValue == null)
					return false;

				Value = newValue;
				return true;
			}
			catch
			{
				return false;
			}

		}

		internal void ChangeLanguage()
		{
			// Only TagList entries are relocalized, and each item's text is looked up again from
			// its tag.
			if (Type == ModelEntityType.TagList)
			{
				for (int i = 0; i < List.Count; ++i)
				{
					List[i].Text = Localize.GetString(List[i].Tag);
				}
			}
		}


		internal void SetEditorScenarioValue(string value)
		{
			// Ignored unless this is an editor-scenario entry that has scenario info attached.
			if (Type != ModelEntityType.EditorScenari)
				return;

			if (EditorScenario == null)
				return;

			Value = value;
		}


	}

}
