/*
 * Defines a message with no payload of its own: Go2FwUpdate adds a name and a Clone to Message,
 * and ExecuteGo2FwUpdate presets FieldFT 0x7D, FieldFC 0x03 and FieldPD 0x00 and leaves FieldINFO
 * unset. Clone in both classes builds a default instance of the same class and copies FieldPD and
 * FieldINFO into new arrays. The header fields are left to that instance's constructor.
 */
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	[GuidAttribute("3A0B90DE-0917-45f9-82C4-97B18D7D0126")]
	public class Go2FwUpdate : Nit.Pelsario.Comm.Command.Message, IMessage, IParse
	{
		[DispId(40)]
		public new string ToString()
		{
			return "Go2FwUpdate";
		}

		[DispId(41)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			Nit.Pelsario.Comm.Command.Go2FwUpdate message = new Nit.Pelsario.Comm.Command.Go2FwUpdate();

			byte[] btPD1 = null;
			if ( FieldPD != null )
			{
				btPD1 = new byte[FieldPD.Length];
				for ( int i=0; i < FieldPD.Length; i++ )
					btPD1[i] = FieldPD[i];
			}
			message.FieldPD = btPD1;

			byte[] btPI1 = null;
			if ( FieldINFO != null )
			{
				btPI1 = new byte[FieldINFO.Length];
				for ( int i=0; i < FieldINFO.Length; i++ )
					btPI1[i] = FieldINFO[i];
			}
			message.FieldINFO = btPI1;

			return message;
		}
    }

	[ClassInterface( ClassInterfaceType.AutoDual )]
	[GuidAttribute("426A791E-7566-4e76-91A2-21FC2E3C7F08")]
	public class ExecuteGo2FwUpdate : Go2FwUpdate, IMessage, IParse
	{
		public ExecuteGo2FwUpdate()
		{
			FieldFT = (byte)0x7D;

			byte[] btFC1 = {0x03};
			FieldFC = btFC1;

			byte[] btPD1 = {0x00};
			FieldPD = btPD1;
		}

		[DispId(50)]
		public new string ToString()
		{
			return "ExecuteGo2FwUpdate";
		}

		[DispId(51)]
		public new Nit.Pelsario.Comm.Command.IMessage Clone()
		{
			// The new instance's constructor supplies FieldFT and FieldFC. Only FieldPD and
			// FieldINFO come from this one, copied byte by byte so the two never share an array;
			// null stays null.
			Nit.Pelsario.Comm.Command.ExecuteGo2FwUpdate message = new Nit.Pelsario.Comm.Command.ExecuteGo2FwUpdate();

			byte[] btPD1 = null;
			if ( FieldPD != null )
			{
				btPD1 = new byte[FieldPD.Length];
				for ( int i=0; i < FieldPD.Length; i++ )
					btPD1[i] = FieldPD[i];
			}
			message.FieldPD = btPD1;

			byte[] btPI1 = null;
			if ( FieldINFO != null )
			{
				btPI1 = new byte[FieldINFO.Length];
				for ( int i=0; i < FieldINFO.Length; i++ )
					btPI1[i] = FieldINFO[i];
			}
			message.FieldINFO = btPI1;

			return message;
		}
	}
}
