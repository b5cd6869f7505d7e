using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	///<summary>
	///Mensaje primitivo de Key Object.
	///Por archivo xml.
	///<?xml version="1.0" encoding="utf-8" ?>
	///<commands>
	///	<command class="KeyObject">
	///		<fc>139</fc>
	///		<pd>0/1/3/5</pd>
	///		<info>00</info>
	///		<progr>progr</progr>
	///		<ko>00000</ko>
	///	</command>
	///</commands>
  ///<seealso cref="Message"/>
  /// <amit interface="E043D2CA-9152-4B2A-8ABD-D4E8EE78743E" />
  /// <amit guid="0AC104DF-BF11-4639-9194-92D37EBF45A3" />
  /// <amit sdoName="KeyObject" />
  ///</summary>
  [Guid("0AC104DF-BF11-4639-9194-92D37EBF45A3")]
	public class KeyObject : Message, IMessage, IParse
	{
    #region Declaracion de variables de los campos del PDU
		private byte _connDev;
		private byte _progr;
		private short _koCode;
    #endregion

    #region Constructor de KeyObject
    ///<summary>
    ///Constructor de KeyObject
    ///</summary>
		public KeyObject()
		{}
    #endregion

    #region Propiedades de KeyObject
    /// <amit dispId="40" />
    [DispId(40)]
		public byte ConnDev
		{
        get { return _connDev; }
        internal set { _connDev = value; }
    }

		/// <amit dispId="41" />
		[DispId(41)]
        public byte Progr
		{
        get { return _progr; }
        internal set { _progr = value; }
    }

		/// <amit dispId="42" />
		[DispId(42)]
        public short KOCode
		{
        get { return _koCode; }
        internal set { _koCode = value; }
    }

		/// <amit dispId="43" />
		[DispId(43)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				//valido si el campo info es mayor o igual a 3
				if (value !=null && value.Length >=3)
				{
                    Progr = this.FieldINFO[0];
                    byte[] _ko = new byte[2];
                    _ko[0] = this.FieldINFO[2];
                    _ko[1] = this.FieldINFO[1];
                    KOCode = BitConverter.ToInt16(_ko, 0);
				}
			}
		}
    #endregion

    #region Sobrecarga del metodo ToString
		///<summary>
		///Es la sobreescritura del metodo ToString para PDU.
		///<returns>
        ///Retorna el nombre de la clase KeyObject.
		///</returns>
		///</summary>
        /// <amit returnVarName="KeyObject" />
        /// <amit dispId="44" />
        [DispId(44)]
		public override string ToString()
		{
			return "KeyObject";
		}
    #endregion

    #region Metodo Clone de KeyObject
    ///<summary>
    ///Metodo Clone de KeyObject permite la clonacion de los datos
    ///de la PDU actual. Devuelve un tipo IMessage.
    ///<returns>
    ///Retorna un objeto tipo IMessage con los datos clonados
    ///de la PDU KeyObject.
    ///</returns>
    ///<seealso cref="IMessage"/>
    ///</summary>
    /// <amit dispId="45" />
    [DispId(45)]
    public IMessage Clone()
    {
      KeyObject MessageCloned=new KeyObject();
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
