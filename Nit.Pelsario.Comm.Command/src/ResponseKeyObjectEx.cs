using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
  ///<summary>
  ///Clase ResponseKeyObjectEx.cs
  ///Mensaje Response-KeyObject
  ///Proposito: Identificador Response-KO, propietario de HOST.
  ///<seealso cref="KeyObject"/>
  ///<seealso cref="IMessage"/>
  /// <amit interface="E43BB007-8530-4F6D-B889-54E413D19178" />
  /// <amit guid="F003FDBB-4713-4924-9CF7-0E8C1AF0B5DF" />
  /// <amit sdoName="ResponseKeyObjectEx" />
  ///</summary>
  [ClassInterface(ClassInterfaceType.AutoDual)]
  [Guid("F003FDBB-4713-4924-9CF7-0E8C1AF0B5DF")]
	public class ResponseKeyObjectEx : KeyObject, IMessage, IParse
	{

    #region Declaracion de variables de los campos de la PDU

    byte _device;

    #endregion

    #region Constructor de ResponseKeyObjectEx

    /// <summary>
    ///Constructor de Respuesta KeyObject
    /// </summary>
    public ResponseKeyObjectEx()
    {
      this.FieldFT=0x7f;
      byte[] _fc = new byte[1];
      _fc[0] = 0x8b;
      this.FieldFC = _fc;
      byte[] _pd = new byte[3];
      _pd[0] = 0x05;
      _pd[1] = 0x00;
      _pd[2] = 0x05;
      this.FieldPD=_pd;
      base.FieldINFO = new byte[5];
    }

    /// <summary>
    /// Constructor con parametros para el Key Object.
    /// </summary>
    /// <param name="device">Device actual.</param>
    /// <param name="connDev">Conn. Dev. actual.</param>
    /// <param name="progr">Progr actual.</param>
    /// <param name="koCode">KO Code actual.</param>
    public ResponseKeyObjectEx(byte device, byte connDev, byte progr, ushort koCode)
      :this()
    {
      Init(device, connDev, progr, (short) koCode);
    }

    #endregion

    #region Propiedades de KeyObject

    [DispId(50)]
    public byte Device
    {
      get { return _device; }
			internal set { _device = value; }
    }


    [DispId(51)]
    public new byte[] FieldINFO
    {
      get
      {
        return base.FieldINFO;
      }
      set
      {
        base.FieldINFO = value;
        //valido si el campo info es mayor o igual a 5
        if (value !=null && value.Length >=5)
        {
          Device = this.FieldINFO[0];
          ConnDev = this.FieldINFO[1];
          Progr = this.FieldINFO[2];
          byte[] _ko = new byte[2];
          _ko[0] = this.FieldINFO[4];
          _ko[1] = this.FieldINFO[3];
          KOCode = BitConverter.ToInt16(_ko, 0);
        }
      }
    }
    #endregion

    /// <summary>
    /// Metodo empleado para inicializar el POD
    /// con parametros.
    /// </summary>
    /// <param name="device">Device actual.</param>
    /// <param name="connDev">Conn. Dev. actual.</param>
    /// <param name="progr">Progr actual.</param>
    /// <param name="koCode">KO Code actual.</param>
    [DispId(53)]
    public void Init(byte device, byte connDev, byte progr, short koCode)
    {
      FieldFT=0x7f;
      byte[] _fc = new byte[1];
      _fc[0] = 0x8b;
      FieldFC = _fc;
      byte[] _pd = new byte[3];
      _pd[0] = 0x05;
      _pd[1] = 0x00;
      _pd[2] = 0x05;
      FieldPD=_pd;
      byte[] _info = new byte[5];
      _info[0] = device;
      _info[1] = connDev;
      _info[2] = progr;
      _info[3] = (byte) ((ushort)koCode>>8);
      _info[4] = (byte) (ushort) koCode;
      base.FieldINFO=_info;
      Device = device;
      ConnDev = connDev;
      Progr = progr;
      KOCode = koCode;
    }

    #region Sobrecarga del metodo ToString
		///<summary>
		///Es la sobreescritura del metodo ToString para PDU.
        ///<returns>
        ///retorna el nombre de la clase ResponseKeyObjectEx.
        ///</returns>
		///</summary>
    /// <amit returnVarName="ResponseKeyObjectEx" />
    /// <amit dispId="54" />
    [DispId(54)]
    public override string ToString()
		{
			return "ResponseKeyObjectEx";
		}
    #endregion

    #region Metodo Clone de ResponseKeyObjectEx
    ///<summary>
    ///Metodo Clone de ResponseKeyObjectEx permite la clonacion de los datos
    ///de la PDU actual. Devuelve un tipo IMessage.
    ///<returns>
    ///Retorna un objeto tipo IMessage con los datos clonados
    ///de la PDU ResponseKeyObjectEx.
    ///</returns>
    ///<seealso cref="IMessage"/>
    ///</summary>
    /// <amit dispId="55" />
    [DispId(55)]
    public IMessage Clone()
    {
      ResponseKeyObjectEx MessageCloned=new ResponseKeyObjectEx();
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
