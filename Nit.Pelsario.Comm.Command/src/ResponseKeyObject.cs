using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	///<summary>
	///Mensaje Response de KeyObject
	///Proposito: Response-KO, propietario de HOST.
	///<seealso cref="KeyObject"/>
	///<seealso cref="IMessage"/>
  /// <amit interface="A57B1F58-8B4A-4776-898B-E561A75EC7CB" />
  /// <amit guid="1EA57F2C-8716-4cea-AF50-67D7000F7C79" />
  /// <amit sdoName="ResponseKeyObject" />
  ///</summary>
  [ClassInterface(ClassInterfaceType.AutoDual)]
  [Guid("1EA57F2C-8716-4cea-AF50-67D7000F7C79")]
	public class ResponseKeyObject : KeyObject, IMessage, IParse
	{
        #region Constructor de ResponseKeyObject

		/// <summary>
		///Constructor de Respuesta KeyObject
		/// </summary>
    public ResponseKeyObject()
    {
      FieldFT=0x7f;
      byte[] _fc = new byte[1];
      _fc[0] = 0x8b;
      FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x03;
      FieldPD=_pd;
			FieldINFO = new byte[3];
    }

    /// <summary>
    /// Constructor con parametros para el Key Object.
    /// </summary>
    /// <param name="progr">Progr actual del comando.</param>
    /// <param name="koCode">KO de Response.</param>
    public ResponseKeyObject(byte progr, ushort koCode)
      :this()
    {
      Init(progr, (short) koCode);
    }

    #endregion


    /// <summary>
    /// Metodo empleado para inicializar el POD
    /// con parametros.
    /// </summary>
    /// <param name="progr">Progr actual del comando.</param>
    /// <param name="koCode">KO de Response.</param>
    [DispId(50)]
    public void Init(byte progr, short koCode)
    {
      FieldFT=0x7f;
      byte[] _fc = new byte[1];
      _fc[0] = 0x8b;
      FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x03;
      FieldPD=_pd;
      byte[] _info = new byte[3];
      _info[0] = progr;
      _info[1] = (byte) ((ushort)koCode>>8);
      _info[2] = (byte) (ushort) koCode;
      FieldINFO=_info;
      Progr = progr;
      KOCode = koCode;
    }
    #region Sobrecarga del metodo ToString
		///<summary>
		///Es la sobreescritura del metodo ToString para PDU.
        ///<returns>
        ///Retorna el nombre de la clase ResponseKeyObject.
        ///</returns>
		///</summary>
    /// <amit returnVarName="ResponseKeyObject" />
    /// <amit dispId="51" />
    [DispId(51)]
    public override string ToString()
		{
			return "ResponseKeyObject";
		}
    #endregion

    #region Metodo Clone de ResponseKeyObject
    ///<summary>
    ///Metodo Clone de ResponseKeyObject permite la clonacion de los datos
    ///de la PDU actual. Devuelve un tipo IMessage.
    ///<returns>
    ///Retorna un objeto tipo IMessage con los datos clonados
    ///de la PDU ResponseKeyObject.
    ///</returns>
    ///<seealso cref="IMessage"/>
    ///</summary>
    /// <amit dispId="52" />
    [DispId(52)]
    public IMessage Clone()
    {
      ResponseKeyObject MessageCloned=new ResponseKeyObject();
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
