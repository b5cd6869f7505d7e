using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm;

namespace Nit.Pelsario.Comm.Command
{	/// <summary>
	/// <code>ObjectModel</code> message.
	/// </summary>
	///	<remarks>
	///	<code>
	///		MessageField[FT] = 127;
	///		MessageField[FC] = 128;
	///		MessageField[PD] = 00;
	///		MessageField[INFO] = {ObjMod, Brand_Line}; 
	/// </code>
	/// </remarks>
	[Guid("3ECFAA82-D8F2-4a9b-9463-10EC9F0755CD")]
	public class ObjectModel : Message,IMessage,IParse
	{
		#region Private_Data
		private short mod_Obj = 0;
		private byte brand_Line = 0;
		#endregion
		#region Public_Properties
		[DispId(40)]
		public short ModObj
		{
			get
			{
				return mod_Obj;
			}
			internal set
			{
				mod_Obj = value;
			}
		}
		[DispId(41)]
		public byte BrandLine
		{
			get
			{
				return brand_Line;
			}
			internal set
			{
			
				brand_Line = value;
			}
		}
		/// <summary>
		/// Get and set Field Information.
		/// </summary>
		[DispId(42)]
		public override byte[] FieldINFO
		{ 
			get { return base.FieldINFO; }
			set
			{
				base.FieldINFO = value;

				if ((value!=null)&&(value.Length >= 3))
				{
					byte[] b = new byte[]{FieldINFO[1], FieldINFO[0]};
					this.ModObj = BitConverter.ToInt16(b, 0);
					BrandLine = FieldINFO[2];
				}
			}
		}
		#endregion
		#region Constructors
		public ObjectModel()
		{}
		#endregion
		#region Public_Methods
		/// <summary>
		/// Returnes a string representation of the message.
		/// </summary>
		/// <returns>A string representing public data of the class.</returns>
		[DispId(43)]
		public new string ToString()
		{
			return "ObjectModel";
		}
		/// <summary>
		/// Clone the message.
		/// </summary>
		/// <returns>
		/// The value of <see cref="IMessage"/> cloned.
		/// </returns>
		[DispId(44)]
		public new IMessage Clone()
		{
			ObjectModel om = new ObjectModel();

			byte[] pd;
			if (FieldPD != null)
			{
				pd = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
					pd[i] = FieldPD[i];
			}
			else
				pd = null;

			om.FieldPD = pd;

			byte[] info;
			if(this.FieldINFO != null)
			{
				info = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
					info[i] = FieldINFO[i];

			}
			else
				info = null;

			om.FieldINFO = info;
			
			return om;
		}
		#endregion
		#region Stubs
		#endregion
	}
}
