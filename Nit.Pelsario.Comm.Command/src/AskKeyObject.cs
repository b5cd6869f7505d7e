using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
  ///<summary>
  ///Clase AskKeyObject.cs
  ///Mensaje Ask de Key Object
  ///Proposito: Clase empleada para leer y capturar la informacion
  ///publica de las clases Key Object.
  ///Por archivo xml.
  ///<?xml version="1.0" encoding="utf-8" ?>
  ///<commands>
  ///  <command class="General.AskKeyObject">
  ///    <amit desc="Prepara primitiva de peticion de lectura key object" />
  ///    <amit fc="139" />
  ///    <amit pd="0" />
  ///    <amit info="" />
  ///  </command>
  ///</commands>
  ///</summary>
  ///<seealso cref="KeyObject"/>
  ///<seealso cref="IMessage"/>
  /// <amit interface="26EDEFB9-E21C-460B-B353-D09E2EA6F9E2" />
  /// <amit guid="E1D29E29-C5B3-430c-9A0D-30D1FBA67CA4" />
  /// <amit sdoName="AskKeyObject" />
  ///</summary>
  [ClassInterface(ClassInterfaceType.AutoDual)]
  [Guid("E1D29E29-C5B3-430c-9A0D-30D1FBA67CA4")]
	public class AskKeyObject : KeyObject, IMessage, IParse
  {

    /// <summary>
    /// Constructor para el objeto AskKeyObject,
    /// con el cual se puede solicitar el Key Object total.
    /// </summary>
    public AskKeyObject()
    {
      this.FieldFT = 0x7e;
      byte[] _fc = new byte[1];
      _fc[0] = 0x8b;
      this.FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x00;
      this.FieldPD = _pd;
    }
	
    #region Sobrecarga del metodo ToString
    ///<summary>
    ///Es la sobreescritura del metodo ToString para PDU.
    ///<returns>
    ///Retorna el nombre de la clase AskKeyObject.
    ///</returns>
    ///</summary>
    /// <amit returnVarName="AskKeyObject" />
    /// <amit dispId="50" />
    [DispId(50)]
    public override string ToString()
    {
      return "AskKeyObject";
    }
    #endregion
  
    #region Metodo Clone de AskKeyObject
    ///<summary>
    ///Metodo Clone de AskKeyObject permite la clonacion de los datos
    ///de la PDU actual. Devuelve un tipo IMessage.
    ///<returns>
    ///Retorna un objeto tipo IMessage con los datos clonados
    ///de la PDU AskKeyObject.
    ///</returns>
    ///<seealso cref="IMessage"/>
    ///</summary>
    /// <amit dispId="51" />
    [DispId(51)]
    public IMessage Clone()
    {
      AskKeyObject MessageCloned=new AskKeyObject();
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
