using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
  ///<summary>
  ///Clase AskKeyObjectEx.cs
  ///Mensaje Ask de Key Object
  ///Proposito: Clase empleada para leer y capturar la informacion
  ///publica de las clases Key Object.
  ///Por archivo xml.
  ///<?xml version="1.0" encoding="utf-8" ?>
  ///<commands>
  ///  <command class="General.AskKeyObjectEx">
  ///    <amit desc="Prepara primitiva de peticion de lectura key object" />
  ///    <amit fc="139" />
  ///    <amit pd="1" />
  ///    <amit info="" />
  ///  </command>
  ///</commands>
  ///</summary>
  ///<seealso cref="KeyObject"/>
  ///<seealso cref="IMessage"/>
  /// <amit interface="3DBB6D62-9CA6-4DCA-BF17-091B67BD879C" />
  /// <amit guid="290574B7-1E42-4ef6-916B-79E2A744F3A9" />
  /// <amit sdoName="AskKeyObjectEx" />
  ///</summary>
  [ClassInterface(ClassInterfaceType.AutoDual)]
  [Guid("290574B7-1E42-4ef6-916B-79E2A744F3A9")]
	public class AskKeyObjectEx : KeyObject, IMessage, IParse
  {
    /// <summary>
    /// Constructor para el objeto AskKeyObjectEx,
    /// con el cual se puede solicitar el Key Object total.
    /// </summary>
    public AskKeyObjectEx()
    {
      FieldFT = 0x7e;
      byte[] _fc = new byte[1];
      _fc[0] = 0x8b;
      FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x01;
      FieldPD =_pd;
    }

    /// <summary>
    /// Constructor para el objeto AskKeyObjectEx.
    /// Recibe por parametro el progr,
    /// con el cual se puede solicitar el Key Object total.
    /// </summary>
    /// <param name="progr">Progr del comando.</param>
    public AskKeyObjectEx(byte progr)
      :this()
    {
      Init(progr);
    }

    /// <summary>
    /// Metodo empleado para inicializar el PDU
    /// con el progr del Key Object solicitado.
    /// </summary>
    /// <param name="progr">Progr del comando.</param>
    /// <amit paramName="progr" varName="progr" />
    /// <amit dispId="50" />
    [DispId(50)]
    public void Init(byte progr)
    {
      this.FieldFT = 0x7e;
      byte[] _fc = new byte[1];
      _fc[0] = 0x8b;
      this.FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x01;
      this.FieldPD =_pd;
      int len = 1;
      byte[] _b = new byte[len];
      _b[0] = progr;
      this.FieldINFO = _b;
      this.Progr = progr;
    }

    #region Sobrecarga del metodo ToString
    ///<summary>
    ///Es la sobreescritura del metodo ToString para PDU.
    ///<returns>
    ///Retorna el nombre de la clase AskKeyObjectEx.
    ///</returns>
    ///</summary>
    /// <amit returnVarName="AskKeyObjectEx" />
    /// <amit dispId="52" />
    [DispId(52)]
    public override string ToString()
    {
      return "AskKeyObjectEx";
    }
    #endregion

    #region Metodo Clone de AskKeyObjectEx
    ///<summary>
    ///Metodo Clone de AskKeyObjectEx permite la clonacion de los datos
    ///de la PDU actual. Devuelve un tipo IMessage.
    ///<returns>
    ///Retorna un objeto tipo IMessage con los datos clonados
    ///de la PDU AskKeyObjectEx.
    ///</returns>
    ///<seealso cref="IMessage"/>
    ///</summary>
    /// <amit dispId="51" />
    [DispId(51)]
    public IMessage Clone()
    {
      AskKeyObjectEx MessageCloned=new AskKeyObjectEx();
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
