using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	///<summary>
	///Mensaje Response de Time
	///<command class="ResponseTime">
	///  <fc>66</fc>
	///  <pd>4</pd>
	///  <info>04050607</info>
	///  <hours>04</hours>
	///  <minutes>05</minutes>
	///  <seconds>06</seconds>
	///  <tzone>07</tzone>
	///</command>
	///</summary>
	///<seealso cref="Time"/>
	///<seealso cref="IMessage"/>
  /// <amit interface="1612D8BC-4EED-4ACE-8263-F260A6C2C2F0" />
  /// <amit guid="F3099B61-3A29-4801-84CB-23D509136BB3" />
  /// <amit sdoName="ResponseTime" />
  ///</summary>
  [ClassInterface(ClassInterfaceType.AutoDual)]
  [Guid("F3099B61-3A29-4801-84CB-23D509136BB3")]
	public class ResponseTime : Time, IMessage, IParse
	{
        #region Constructor de ResponseTime

		/// <summary>
		///Constructor de Respuesta Time
		/// </summary>
    public ResponseTime()
    {
      this.FieldFT=0x7f;
      byte[] _fc = new byte[1];
      _fc[0] = 0x66;
      this.FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x04;
      this.FieldPD=_pd;
      byte[] _info=new byte[4];
      this.FieldINFO=_info;
    }

    /// <summary>
    /// Constructor con parametros para el Time.
    /// </summary>
    /// <param name="hours">Hora actual.</param>
    /// <param name="minutes">Minutos actuales.</param>
    /// <param name="seconds">Segundos actuales.</param>
    /// <param name="timeZone">Zona Horaria.</param>
    public ResponseTime(byte hours, byte minutes, byte seconds, byte timeZone)
      :this()
    {
      Init(hours, minutes, seconds, timeZone);
    }

    #endregion

    #region Metodo Init de ResponseTime

    /// <summary>
    /// Constructor de Response para el Time.
    /// </summary>
    /// <param name="hours">Hora actual.</param>
    /// <param name="minutes">Minutos actuales.</param>
    /// <param name="seconds">Segundos actuales.</param>
    /// <param name="timeZone">Zona Horaria.</param>
    /// <amit paramName="hours" varName="hours" />
    /// <amit paramName="minutes" varName="minutes" />
    /// <amit paramName="seconds" varName="seconds" />
    /// <amit paramName="timeZone" varName="timeZone" />
    /// <amit dispId="50" />
    [DispId(50)]
		public void Init(byte hours, byte minutes, byte seconds, byte timeZone)
		{
      byte[] _fc = new byte[1];
      _fc[0] = 0x66;
      this.FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x04;
      this.FieldPD=_pd;
      byte[] _info = new byte[4];
      _info[0] = hours;
      _info[1] = minutes;
      _info[2] = seconds;
      _info[3] = timeZone;
      this.FieldINFO=_info;
      Hours = hours;
      Minutes = minutes;
      Seconds = seconds;
      TimeZone = timeZone;
		}
    #endregion

    #region Sobrecarga del metodo ToString
		///<summary>
		///Es la sobreescritura del metodo ToString para PDU.
        ///<returns>
        ///retorna el nombre de la clase ResponseTime.
        ///</returns>
		///</summary>
        /// <amit returnVarName="ResponseTime" />
        /// <amit dispId="51" />
        [DispId(51)]
		public override string ToString()
		{
			return "ResponseTime";
		}
    #endregion

    #region Metodo Clone de ResponseTime
    ///<summary>
    ///Metodo Clone de ResponseTime permite la clonacion de los datos
    ///de la PDU actual. Devuelve un tipo IMessage.
    ///<returns>
    ///Retorna un objeto tipo IMessage con los datos clonados
    ///de la PDU ResponseTime.
    ///</returns>
    ///<seealso cref="IMessage"/>
    ///</summary>
    /// <amit dispId="52" />
    [DispId(52)]
    public IMessage Clone()
    {
      ResponseTime MessageCloned=new ResponseTime();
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
