/*
 * Holds one protocol frame as the fields FT, FC, PD, INFO and FCS. Setting FT, FC, PD or INFO
 * recomputes the two-byte FCS from all four. ToByteArray serialises the fields in that order, and
 * ValidateFCS recomputes the checksum and compares it with the stored FCS. The
 * ICustomTypeDescriptor members expose the fields to designer tools in frame order and give the
 * byte-array properties a byte-array editor.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[Guid("C40CE55A-8AAA-4ba3-B54A-513C102C4645")]
	public class Message : IMessage, IParse, ICustomTypeDescriptor
	{
		/// <summary>
		/// The values match the EXECUTE, ASK and RESPONSE constants below (0x7D = 125, 0x7E = 126,
		/// 0x7F = 127).
		/// </summary>
		[Guid("A8CC193F-F7D8-45c3-A5DD-D0D2D506FC2F")]
		public enum Type : int
		{
			Execute = 0x7D,
			Ask = 0x7E,
			Response = 0x7F
		};

		[TypeConverter(typeof(Nit.Pelsario.ByteArrayEditor.ByteConverter))]
		[Category("Message fields")]
		[DispId(10)]
		public byte FieldFT
		{
			get
			{
				return this.fieldFT;
			}
			// Each field setter recalculates the FCS immediately, so the checksum tracks the
			// latest value of every field.
			set
			{
				this.fieldFT = value;
				this.CalculateFCS();
			}
		}

		[
		Editor(
		typeof(Nit.Pelsario.ByteArrayEditor.ByteArrayEditor),
		typeof(System.Drawing.Design.UITypeEditor))]
		[Category("Message fields")]
		[DispId(11)]
		public byte[] FieldFC
		{
			get
			{
				return this.fieldFC;
			}
			set
			{
				this.fieldFC = value;
				this.CalculateFCS();
			}
		}

		[DispId(12)]
		[Editor(
		typeof(Nit.Pelsario.ByteArrayEditor.ByteArrayEditor),
		typeof(System.Drawing.Design.UITypeEditor))]
		[Category("Message fields")]
		public byte[] FieldPD
		{
			get
			{
				return this.fieldPD;
			}
			set
			{
				this.fieldPD = value;
				this.CalculateFCS();
			}
		}

		[Category("Message fields")]
		[DispId(13)]
		[Editor(
		typeof(Nit.Pelsario.ByteArrayEditor.ByteArrayEditor),
		typeof(System.Drawing.Design.UITypeEditor))]
		public virtual byte[] FieldINFO
		{
			get
			{
				return this.fieldINFO;
			}
			set
			{
				this.fieldINFO = value;
				this.CalculateFCS();
			}
		}

		/// <summary>
		/// The setter does not recompute anything, and any later FT, FC, PD or INFO assignment
		/// overwrites this value. When loading a received frame, FCS must therefore be assigned
		/// last for ValidateFCS to check it.
		/// </summary>
		[Category("Message fields")]
		[DispId(14)]
		[ReadOnly(true)]
		[Editor(
		typeof(Nit.Pelsario.ByteArrayEditor.ByteArrayEditor),
		typeof(System.Drawing.Design.UITypeEditor))]
		public byte[] FieldFCS
		{
			get
			{
				return this.fieldFCS;
			}
			set
			{
				this.fieldFCS = value;
			}
		}

		[DispId(15)]
		public OnValidate Validate
		{
			get
			{
				return this.validate;
			}
			set
			{
				this.validate = value;
			}
		}

		[DispId(16)]
		public const byte EXECUTE = 125;

		[DispId(17)]
		public const byte ASK = 126;

		[DispId(17)]
		public const byte RESPONSE = 127;

		[ComVisible(false)]
		private byte[] fieldFC = null;

		[ComVisible(false)]
		private byte[] fieldPD = null;

		[ComVisible(false)]
		private byte[] fieldINFO = null;

		/// <summary>
		/// Filled on the first GetProperties call and reused afterwards, so the attribute filter of
		/// later calls has no effect.
		/// </summary>
		[ComVisible(false)]
		private PropertyDescriptorCollection pds;

		[ComVisible(false)]
		private byte fieldFT = 0;
		private byte[] fieldFCS = null;
		private OnValidate validate = null;

		public Message()
		{
		}

		[DispId(18)]
		public override string ToString()
		{
			return "Message";
		}

		/// <summary>
		/// All four fields are copied as new arrays, so the clone shares no buffers with the
		/// source, and its setters rebuild the FCS. A null FC in the source leaves the clone's FC
		/// null.
		/// </summary>
		[DispId(19)]
		public virtual IMessage Clone()
		{
			Message m = new Message();
			m.FieldFT = this.FieldFT;
			if (this.FieldFC != null)
			{
				byte[] val = new byte[this.FieldFC.Length];
				for (int i = 0; i < this.FieldFC.Length; i++)
					val[i] = this.FieldFC[i];
				m.FieldFC = val;
			}
			byte[] pd = null;
			if (this.FieldPD != null)
			{
				pd = new byte[this.FieldPD.Length];
				for (int i = 0; i < this.FieldPD.Length; i++)
					pd[i] = this.FieldPD[i];
			}
			m.FieldPD = pd;
			byte[] info = null;
			if (this.FieldINFO != null)
			{
				info = new byte[this.FieldINFO.Length];
				for (int i = 0; i < this.FieldINFO.Length; i++)
					info[i] = this.FieldINFO[i];
			}
			m.FieldINFO = info;
			return m;
		}

		/// <summary>
		/// The output is FT, then FC, PD, INFO and FCS, with null fields skipped. For example, FT
		/// 0x7D, FC {0x08}, PD {0x00} and FCS {0x09, 0x12} give five bytes.
		/// </summary>
		[DispId(20)]
		public virtual byte[] ToByteArray()
		{
			int index = 0;
			long length = 0;
			length++;
			if (this.FieldFC != null)
				length = length += this.FieldFC.Length;
			if (this.FieldPD != null)
				length = length += this.FieldPD.Length;
			if (this.FieldINFO != null)
				length = length += this.FieldINFO.Length;
			if (this.FieldFCS != null)
				length = length += this.FieldFCS.Length;
			byte[] res = new byte[length];
			res[0] = this.FieldFT;
			index = 1;
			if (this.FieldFC != null)
			{
				for (int i = 0; i < this.FieldFC.Length; i++)
					res[index + i] = this.FieldFC[i];
				index = index += this.FieldFC.Length;
			}
			if (this.FieldPD != null)
			{
				for (int i = 0; i < this.FieldPD.Length; i++)
					res[index+i] = this.FieldPD[i];
				index = index += this.FieldPD.Length;
			}
			if (this.FieldINFO != null)
			{
				for (int i = 0; i < this.FieldINFO.Length; i++)
					res[index+i] = this.FieldINFO[i];
				index = index += this.FieldINFO.Length;
			}
			if (this.FieldFCS != null)
			{
				for (int i = 0; i < this.FieldFCS.Length; i++)
					res[index+i] = this.FieldFCS[i];
			}
			return res;
		}

		/// <summary>
		/// Returns true only when both stored FCS bytes equal the values computed by the same sum
		/// as CalculateFCS.
		/// </summary>
		[DispId(21)]
		public virtual bool ValidateFCS()
		{
			int len, index = 0;
			int i = 0;
			byte fcs1 = 1;
			byte fcs2 = 0;
			byte[] vc;
			if (this.FieldINFO != null)
				len = (this.FieldFC != null ? this.FieldFC.Length : 0) + (this.FieldPD != null ? this.FieldPD.Length : 0) + this.FieldINFO.Length + 1;
			else
				len = (this.FieldFC != null ? this.FieldFC.Length : 0) + (this.FieldPD != null ? this.FieldPD.Length : 0) + 1;


			vc = new byte[len];
			vc[i++] = this.FieldFT;
			for (index = 0; this.FieldFC != null && index < this.FieldFC.Length; index++)
				vc[i++] = this.FieldFC[index];
			for (index = 0; this.FieldPD != null && index < this.FieldPD.Length; index++)
				vc[i++] = this.FieldPD[index];
			if (this.FieldINFO != null)
			{
				for (index = 0; index < this.FieldINFO.Length; index++)
					vc[i++] = this.FieldINFO[index];
			}

			// Starting at 1 leaves FT out of the checksum. Both sums wrap modulo 256 because they
			// are bytes.
			for (index = 1; index < len; index++)
			{
				fcs1 += vc[index];
				fcs2 += fcs1;
			}
			// FieldFCS must hold at least two bytes, because a null or shorter array makes this
			// indexing throw.
			if (this.FieldFCS[0] == fcs1 && this.FieldFCS[1] == fcs2)
				return true;
			else
				return false;
		}

		/// <summary>
		/// fcs1 starts at 1 and adds each byte after FT, and fcs2 accumulates every running fcs1.
		/// For FT 0x7D, FC {0x08} and PD {0x00}: fcs1 goes 9 then 9, and fcs2 goes 9 then 18,
		/// giving FCS {9, 18}.
		/// </summary>
		[DispId(22)]
		public virtual bool CalculateFCS()
		{
			int len = 0;
			int index = 0;
			int i = 0;

			len++;
			if (this.FieldFC != null)
				len += this.FieldFC.Length;
			if (this.FieldPD != null)
				len += this.FieldPD.Length;
			if (this.FieldINFO != null)
				len += this.FieldINFO.Length;

			byte[] vc = new byte[len];
			vc[i++] = this.FieldFT;
			if (this.FieldFC != null)
			{
				for (index = 0; index < this.FieldFC.Length; index++)
					vc[i++] = this.FieldFC[index];
			}
			if (this.FieldPD != null)
			{
				for (index = 0; index < this.FieldPD.Length; index++)
					vc[i++] = this.FieldPD[index];
			}
			if (this.FieldINFO != null)
			{
				for (index = 0; index < this.FieldINFO.Length; index++)
					vc[i++] = this.FieldINFO[index];
			}

			// len is at least 1 because FT is always counted.
			if (len > 0)
			{
				byte fcs1 = 0x01;
				byte fcs2 = 0x00;
				for (index = 1; index < len; index++)
				{
					fcs1 += vc[index];
					fcs2 += fcs1;
				}
				this.FieldFCS = new byte[2];
				this.FieldFCS[0] = fcs1;
				this.FieldFCS[1] = fcs2;
				return true;
			}
			else
				return false;
		}

		[DispId(23)]
		public AttributeCollection GetAttributes()
		{
			return TypeDescriptor.GetAttributes(this, true);
		}

		[DispId(24)]
		public string GetClassName()
		{
			return TypeDescriptor.GetClassName(this, true);
		}

		[DispId(25)]
		public string GetComponentName()
		{
			return TypeDescriptor.GetComponentName(this, true);
		}

		[DispId(26)]
		public TypeConverter GetConverter()
		{
			return TypeDescriptor.GetConverter(this, true);
		}

		[DispId(27)]
		public EventDescriptor GetDefaultEvent()
		{
			return TypeDescriptor.GetDefaultEvent(this, true);
		}

		[DispId(28)]
		public PropertyDescriptor GetDefaultProperty()
		{
			return TypeDescriptor.GetDefaultProperty(this, true);
		}

		[DispId(29)]
		public EventDescriptorCollection GetEvents(Attribute[] attributes)
		{
			return TypeDescriptor.GetEvents(this, attributes, true);
		}

		[DispId(30)]
		public EventDescriptorCollection GetEvents()
		{
			return TypeDescriptor.GetEvents(this, true);
		}

		/// <summary>
		/// The first call copies the type's descriptors into a mutable collection. Every call then
		/// moves FieldFT, FieldFC, FieldPD, FieldINFO and FieldFCS to positions 0 to 4, so tools
		/// list them in frame order. Find ignores case.
		/// </summary>
		[DispId(31)]
		public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
		{
			if (this.pds == null)
			{
				PropertyDescriptorCollection orig = TypeDescriptor.GetProperties(this, attributes, true);
				this.pds = new PropertyDescriptorCollection(null);
				foreach (PropertyDescriptor pd in orig)
					this.pds.Add(pd);
			}
			PropertyDescriptor p = null;
			//---------- order properties -----------
			p = this.pds.Find("FieldFT", true);
			if (this.pds.IndexOf(p) != 0)
			{
				this.pds.Remove(p);
				this.pds.Insert(0, p);
			}
			p = this.pds.Find("FieldFC", true);
			if (this.pds.IndexOf(p) != 1)
			{
				this.pds.Remove(p);
				this.pds.Insert(1, p);
			}
			p = this.pds.Find("FieldPD", true);
			if (this.pds.IndexOf(p) != 2)
			{
				this.pds.Remove(p);
				this.pds.Insert(2, p);
			}
			p = this.pds.Find("FieldINFO", true);
			if (this.pds.IndexOf(p) != 3)
			{
				this.pds.Remove(p);
				this.pds.Insert(3, p);
			}
			p = this.pds.Find("FieldFCS", true);
			if (this.pds.IndexOf(p) != 4)
			{
				this.pds.Remove(p);
				this.pds.Insert(4, p);
			}
			//---------- order properties -----------
			return pds;
		}

		/// <summary>
		/// Same ordering as the filtered overload, and it shares the same cache, so whichever
		/// overload runs first decides the contents.
		/// </summary>
		[DispId(32)]
		public PropertyDescriptorCollection GetProperties()
		{
			if (this.pds == null)
			{
				PropertyDescriptorCollection orig = TypeDescriptor.GetProperties(this, true);
				this.pds = new PropertyDescriptorCollection(null);
				foreach (PropertyDescriptor pd in orig)
					this.pds.Add(pd);
			}
			PropertyDescriptor p = null;
			//---------- order properties -----------
			p = this.pds.Find("FieldFT", true);
			if (this.pds.IndexOf(p) != 0)
			{
				this.pds.Remove(p);
				this.pds.Insert(0, p);
			}
			p = this.pds.Find("FieldFC", true);
			if (this.pds.IndexOf(p) != 1)
			{
				this.pds.Remove(p);
				this.pds.Insert(1, p);
			}
			p = this.pds.Find("FieldPD", true);
			if (this.pds.IndexOf(p) != 2)
			{
				this.pds.Remove(p);
				this.pds.Insert(2, p);
			}
			p = this.pds.Find("FieldINFO", true);
			if (this.pds.IndexOf(p) != 3)
			{
				this.pds.Remove(p);
				this.pds.Insert(3, p);
			}
			p = this.pds.Find("FieldFCS", true);
			if (this.pds.IndexOf(p) != 4)
			{
				this.pds.Remove(p);
				this.pds.Insert(4, p);
			}
			//---------- order properties -----------
			return pds;
		}

		/// <summary>
		/// Every descriptor is owned by this instance.
		/// </summary>
		[DispId(33)]
		public object GetPropertyOwner(PropertyDescriptor pd)
		{
			return this;
		}


		/// <summary>
		/// editorBaseType is ignored, and the lookup always asks for the ByteArrayEditor type.
		/// </summary>
		[DispId(34)]
		public object GetEditor(System.Type editorBaseType)
		{
			return TypeDescriptor.GetEditor(this, typeof(Nit.Pelsario.ByteArrayEditor.ByteArrayEditor), true);
		}
	}

}
