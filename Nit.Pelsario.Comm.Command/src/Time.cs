using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	///<summary>
	///Mensaje primitivo de Time
	///Por archivo xml.
	///<?xml version="1.0" encoding="utf-8" ?>
	///<commands>
	///		<command class="Time">
	///<fc>FC</fc>
	///<pd>PD</pd>
	///<info>INFO</info>
	///<hours>Hours</hours>
	///<minutes>Minutes</minutes>
	///<seconds>Seconds</seconds>
	///<timezone>tZone</timezone>
	///		</command>
	///</commands>
  ///<seealso cref="Message"/>
	///<seealso cref="IMessage"/>
  /// <amit interface="67E25A49-B395-4E80-A27D-7BF33D1517FB" />
  /// <amit guid="6793D8B5-7070-47a7-BC88-2827F9634EB8" />
  /// <amit sdoName="Time" />
  ///</summary>
  [Guid("6793D8B5-7070-47a7-BC88-2827F9634EB8")]
	public class Time : Message, IMessage, IParse
	{
        #region Declaracion de variables de los campos de la PDU
		private byte _hours;
		private byte _minutes;
		private byte _seconds;
		private byte _timeZone;
        #endregion

        #region Constructor de Time
        ///<summary>
        ///Constructor de Time
        ///</summary>
		public Time()
		{}
        #endregion

        #region Propiedades del Time
        /// <amit dispId="40" />
        [DispId(40)]
		public byte Hours
		{
			get { return _hours;}
			internal set { _hours = value; }
		}

		/// <amit dispId="41" />
        [DispId(41)]
		public byte Minutes
		{
			get { return _minutes;}
			internal set { _minutes = value; }
    }

		/// <amit dispId="42" />
        [DispId(42)]
		public byte Seconds
		{
			get { return _seconds;}
			internal set { _seconds = value; }
		}

		/// <amit dispId="43" />
        [DispId(43)]
		public byte TimeZone
		{
			get { return _timeZone;}
			internal set { _timeZone = value; }
		}

        /// <amit dispId="44" />
        [DispId(44)]
		public new byte[] FieldINFO
		{
			get
			{
				return base.FieldINFO;
			}
			set
			{
				base.FieldINFO = value;
				//valido si el campo info es mayor o igual a 4
				if (value !=null && value.Length >=4)
				{
					Hours = this.FieldINFO[0];
					Minutes = this.FieldINFO[1];
					Seconds = this.FieldINFO[2];
					TimeZone = this.FieldINFO[3];
				}
            }
        }
        #endregion

        #region Sobrecarga del metodo ToString
		///<summary>
		///Es la sobreescritura del metodo ToString para PDU.
        ///<returns>
        ///Retorna el nombre de la clase Time.
        ///</returns>
		///</summary>
        /// <amit returnVarName="Time" />
        /// <amit dispId="45" />
        [DispId(45)]
		public override string ToString()
		{
			return "Time";
		}
        #endregion

        #region Metodo Clone de Time
        ///<summary>
        ///Metodo Clone de Time permite la clonacion de los datos
        ///de la PDU actual. Devuelve un tipo IMessage.
        ///<returns>
        ///Retorna un objeto tipo IMessage con los datos clonados
        ///de la PDU Time.
        ///</returns>
        ///<seealso cref="IMessage"/>
        ///</summary>
        /// <amit dispId="46" />
        [DispId(46)]
        public IMessage Clone()
        {
            Time MessageCloned = new Time();
            byte[] _byte_pd = null;
            if (this.FieldPD != null)
            {
                _byte_pd = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    _byte_pd[i] = this.FieldPD[i];
                }
            }
            MessageCloned.FieldPD = _byte_pd;
            byte[] _byte_info = null;
            if (this.FieldINFO != null)
            {
                _byte_info = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    _byte_info[i] = this.FieldINFO[i];
                }
            }
            MessageCloned.FieldINFO = _byte_info;
            return MessageCloned;
        }
        #endregion
	}
}
