using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	///<summary>
	///Mensaje primitivo de Execute de Time
	///<command class="ExecuteTime">
	///  <fc>66</fc>
	///  <pd>4</pd>
	///  <info>04050607</info>
	///  <hours>04</hours>
	///  <minutes>05</minutes>
	///  <seconds>06</seconds>
	///  <tzone>07</tzone>
	///</command>
	///</summary>
	///	<seealso cref="Time"/>
	///	<seealso cref="IMessage"/>
  /// <amit interface="522CA0B8-7162-4F36-8003-577BAA4B98F0" />
  /// <amit guid="33427704-0F94-4738-92A8-A97ED2BA5106" />
  /// <amit sdoName="ExecuteTime" />
  ///</summary>
  [Guid("33427704-0F94-4738-92A8-A97ED2BA5106")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class ExecuteTime : Time, IMessage, IParse
	{
    ///<summary>
    ///Constructor de ExecuteTime
    ///</summary>
		public ExecuteTime()
		{
      this.FieldFT=0x7d;
      byte[] _fc = new byte[1];
      _fc[0] = 0x66;
      this.FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x04;
      this.FieldPD=_pd;
      byte[] _info=new byte[4];
      this.FieldINFO=_info;
		}

    ///<summary>
    ///Constructor de ExecuteTime con parametros
    ///</summary>
    public ExecuteTime(byte hours, byte minutes, byte seconds, byte timeZone)
      :this()
    {
      Init(hours, minutes, seconds, timeZone);
    }
    ///<summary>
    ///Metodo empleado para inicializar el PDU
    ///con parametros
    ///<param name="hours">Hora.</param>
    ///<param name="minutes">Minutos.</param>
    ///<param name="seconds">Segundos.</param>
    ///<param name="timeZone">Zona horaria.</param>
    ///</summary>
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
      byte[] _info=new byte[4];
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

    #region Sobrecarga del metodo ToString
		///<summary>
		///Es la sobreescritura del metodo ToString para PDU.
        ///<returns>
        ///Retorna el nombre de la clase ExecuteTime.
        ///</returns>
		///</summary>
        /// <amit returnVarName="ExecuteTime" />
        /// <amit dispId="51" />
        [DispId(51)]
		public override string ToString()
		{
			return "ExecuteTime";
		}
    #endregion

    #region Metodo Clone de ExecuteTime
    ///<summary>
    ///Metodo Clone de ExecuteTime permite la clonacion de los datos
    ///de la PDU actual. Devuelve un tipo IMessage.
    ///<returns>
    ///Retorna un objeto tipo IMessage con los datos clonados
    ///de la PDU ExecuteTime.
    ///</returns>
    ///<seealso cref="IMessage"/>
    ///</summary>
    /// <amit dispId="52" />
    [DispId(52)]
    public IMessage Clone()
    {
      ExecuteTime MessageCloned=new ExecuteTime();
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
