using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	///<summary>
	///Mensaje Execute de Key Object.
	///Pagina: 125
  ///Por archivo xml.
  ///<?xml version="1.0" encoding="utf-8" ?>
  ///<commands>
  ///  <command class="ExecuteKeyObject">
  ///    <fc>139</fc>
  ///    <pd>3</pd>
  ///    <info>00</info>
  ///    <progr>01</progr>
  ///    <koCode>0002</koCode>
  ///  </command>
  ///</commands>
	///<seealso cref="KeyObject"/>
	///<seealso cref="IMessage"/>
  /// <amit interface="EA5E714A-5015-45C8-ABC8-5EC73E140495" />
  /// <amit guid="E40967E4-B1A6-4621-A4DC-ED1EAC0D3479" />
  /// <amit sdoName="ExecuteKeyObject" />
  ///</summary>
  [Guid("E40967E4-B1A6-4621-A4DC-ED1EAC0D3479")]	
  [ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteKeyObject : KeyObject, IMessage, IParse
	{
    ///<summary>
    ///Constructor de ExecuteKeyObject
    ///</summary>
		public ExecuteKeyObject()
		{
      this.FieldFT=0x7d;
      byte[] _fc = new byte[1];
      _fc[0] = 0x8b;
      this.FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x03;
      this.FieldPD=_pd;
      this.FieldINFO=new byte[3];
    }

    ///<summary>
    ///Constructor de ExecuteKeyObject con parametros
    ///</summary>
    public ExecuteKeyObject(byte progr, ushort koCode) :
        this()
    {
      Init(progr, (short) koCode);
    }
    ///<summary>
    ///Metodo empleado para inicializar el PDU
    ///con parametros
    ///<param name="progr">Progr del comando.</param>
    ///<param name="koCode">Ko Code del comando.</param>
    ///</summary>
    /// <amit paramName="progr" varName="progr" />
    /// <amit paramName="koCode" varName="koCode" />
    /// <amit dispId="50" />
    [DispId(50)]
		public void Init(byte progr, short koCode)
		{
      this.FieldFT=0x7d;
      byte[] _fc = new byte[1];
      _fc[0] = 0x8b;
      this.FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x03;
      this.FieldPD=_pd;
      byte[] _info=new byte[3];
      _info[0] = progr;
      _info[1] = (byte) ((ushort)koCode>>8);
      _info[2] = (byte) (ushort)koCode;
      this.FieldINFO=_info;
      Progr = progr;
      KOCode = koCode;
		}

    #region Sobrecarga del metodo ToString
		///<summary>
		///Es la sobreescritura del metodo ToString para PDU.
        ///<returns>
        ///Retorna el nombre de la clase ExecuteKeyObject.
        ///</returns>
		///</summary>
    /// <amit returnVarName="ExecuteKeyObject" />
    /// <amit dispId="51" />
    [DispId(51)]
		public override string ToString()
		{
			return "ExecuteKeyObject";
		}
    #endregion

    #region Metodo Clone de ExecuteKeyObject
    ///<summary>
    ///Metodo Clone de ExecuteKeyObject permite la clonacion de los datos
    ///de la PDU actual. Devuelve un tipo IMessage.
    ///<returns>
    ///Retorna un objeto tipo IMessage con los datos clonados
    ///de la PDU ExecuteKeyObject.
    ///</returns>
    ///<seealso cref="IMessage"/>
    ///</summary>
    /// <amit dispId="52" />
    [DispId(52)]
    public IMessage Clone()
    {
      ExecuteKeyObject MessageCloned=new ExecuteKeyObject();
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
