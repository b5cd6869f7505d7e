using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	///<summary>
	///Mensaje Ask de Time
	///Por archivo xml.
	///<?xml version="1.0" encoding="utf-8" ?>
	///<commands>
	///		<command class="AskTime">
	///			<fc>66</fc>
	///			<pd>0</pd>
	///		</command>
	///</commands>
  ///<seealso cref="Time"/>
	///<seealso cref="IMessage"/>
  /// <amit interface="5EE196E1-F41E-4C17-8E8B-F95FBE7248B1" />
  /// <amit guid="44F6BCD0-88D3-4f24-978D-57EB1FC2FADC" />
  /// <amit sdoName="AskTime" />
  ///</summary>
  [ClassInterface(ClassInterfaceType.AutoDual)]
  [Guid("44F6BCD0-88D3-4f24-978D-57EB1FC2FADC")]
	public class AskTime : Time, IMessage, IParse
	{
    ///<summary>
    ///Constructor de AskTime
    ///</summary>
    public AskTime()
    {
      this.FieldFT=0x7e;
      byte[] _fc = new byte[1];
      _fc[0] = 0x66;
      this.FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x00;
      this.FieldPD=_pd;
    }

    #region Sobrecarga del metodo ToString
		///<summary>
		///Es la sobreescritura del metodo ToString para PDU.
        ///<returns>
        ///Retorna el nombre de la clase AskTime.
        ///</returns>
		///</summary>
        /// <amit returnVarName="AskTime" />
        /// <amit dispId="50" />
        [DispId(50)]
		public override string ToString()
		{
			return "AskTime";
		}
    #endregion

    #region Metodo Clone de Ask
    ///<summary>
    ///Metodo Clone de AskTime permite la clonacion de los datos
    ///de la PDU actual. Devuelve un tipo IMessage.
    ///<returns>
    ///Retorna un objeto tipo IMessage con los datos clonados
    ///de la PDU AskTime.
    ///</returns>
    ///<seealso cref="IMessage"/>
    ///</summary>
    /// <amit dispId="51" />
    [DispId(51)]
    public IMessage Clone()
    {
      AskTime MessageCloned=new AskTime();
      byte[] _byte_pd = null;
      if (this.FieldPD!=null)
      {
        _byte_pd =new byte[this.FieldPD.Length];
        for(int i=0; i<this.FieldPD.Length; i++)
        {
          _byte_pd[i]=this.FieldPD[i];
        }
      }
      MessageCloned.FieldPD=_byte_pd;

      byte[] _byte_info = null;
      if (this.FieldINFO!=null)
      {
        _byte_info =new byte[this.FieldINFO.Length];
        for(int i=0; i<this.FieldINFO.Length; i++)
        {
          _byte_info[i]=this.FieldINFO[i];
        }
      }
      MessageCloned.FieldINFO=_byte_info;
      return MessageCloned;
    }
    #endregion
	}
}
