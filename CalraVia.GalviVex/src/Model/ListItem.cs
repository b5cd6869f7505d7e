using System;
using CalraVia.GalviVex.Localization;

namespace CalraVia.GalviVex.Model
{
	///<summary>
	/// Rappresents items inside comboBox
	///</summary>
	internal class ListItem
	{
		#region Acc
		/// <summary>
		/// The tag of the item ~ stores the hash of the text used for localization and to uniquely identify the item
		/// </summary>
		internal string Tag
		{
			get;
			set;
		}

		/// <summary>
		/// The text of the item
		/// </summary>
		internal string Text
		{
			get;
			set;
		}

		/// <summary>
		/// The value of the item
		/// </summary>
		internal string Value
		{
			get;
			set;
		}

		/// <summary>
		/// Indicates whether the item is localized
		/// </summary>
		internal bool Localizable
		{
			get;
			set;
		}

		/// <summary>
		/// The image of the item
		/// </summary>
		internal string Image
		{
			get;
			set;
		}
		#endregion Acc


		#region Constructors

		/// <summary>
		/// The default Constructor
		/// </summary>
		internal ListItem()
		{
			Tag = "";
			Text = "";
			Value = "";
			Image = "";
			Localizable = true;
		}

		/// <summary>
		/// The optional constructor
		/// </summary>
		/// <param name="tag">The optional tag</param>
		/// <param name="value">The optional value</param>
		/// <param name="localizable">Optional flags to indicate if the item has to be localizable</param>
		/// <param name="img">The optional image link</param>
		internal ListItem(string tag, string value, bool localizable, string img)
			: this()
		{
			Tag = tag;
			Value = value;
			Localizable = localizable;
			Image = img;
		}

		/// <summary>
		/// The optional constructor complete
		/// </summary>
		/// <param name="tag">The optional tag</param>
		/// <param name="text">The optional text of the item</param>
		/// <param name="value">The optional value</param>
		/// <param name="localizable">Optional flags to indicate if the item has to be localizable</param>
		/// <param name="img">The optional image link</param>
		internal ListItem(string tag, string text, string value, bool localizable, string img)
			: this()
		{
			Tag = tag;
			Text = text;
			Value = value;
			Localizable = localizable;
			Image = img;
		}
		#endregion Constructors


		#region  Methods

		/// <summary>
		/// Localize the item accordingly to the selected language
		/// </summary>
		internal void Localize()
		{
			if (Localizable)
			{
				Text = CalraVia.GalviVex.Localization.Localize.GetString(Tag);
			}
		}

		/// <param name="obj">The object to evaluate</param>
		/// <returns> true if the object is a ListItem that has the same tag</returns>
		public override bool Equals(object obj)
		{
			if (obj == null)
			{
				return false;
			}
			if (!(obj is ListItem))
			{
				return false;
			}
			ListItem other = obj as ListItem;
			return (this.Tag.Equals(other.Tag));
		}

		/// <returns>The hash code of the object</returns>
		public override int GetHashCode()
		{
			return base.GetHashCode();
		}
		#endregion Methods
	}
}
