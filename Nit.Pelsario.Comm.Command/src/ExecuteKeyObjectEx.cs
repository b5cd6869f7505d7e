using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
  ///<summary>
  ///Clase ExecuteKeyObjectEx.cs
  ///Mensaje Execute de Key Object.
  ///Pagina: 125
  ///</summary>
  ///<seealso cref="KeyObject"/>
  ///<seealso cref="IMessage"/>
  /// <amit interface="3CBE2E81-23B9-493C-ADB9-7008B82D3000" />
  /// <amit guid="FF2B7773-2EB8-487c-B388-4BFA2C4245DC" />
  /// <amit sdoName="ExecuteKeyObjectEx" />
  ///</summary>
  [ClassInterface(ClassInterfaceType.AutoDual)]
  [Guid("FF2B7773-2EB8-487c-B388-4BFA2C4245DC")]
	public class ExecuteKeyObjectEx : KeyObject, IMessage, IParse
	{
        #region Declaracion de variables de los campos de la PDU

        byte _device;

        #endregion

        #region Constructor de ExecuteKeyObjectEx

        /// <summary>
        ///Constructor de Execute KeyObject
        /// </summary>
        public ExecuteKeyObjectEx()
        {
            this.FieldFT = 0x7d;
            byte[] _fc = new byte[1];
            _fc[0] = 0x8b;
            this.FieldFC = _fc;
            byte[] _pd = new byte[3];
            _pd[0] = 0x05;
            _pd[1] = 0x00;
            _pd[2] = 0x05;
            this.FieldPD = _pd;
            base.FieldINFO = new byte[5];
        }

        /// <summary>
        /// Constructor con parametros para el Key Object.
        /// </summary>
        /// <param name="device">Device actual.</param>
        /// <param name="connDev">Conn. Dev. actual.</param>
        /// <param name="progr">Progr actual.</param>
        /// <param name="koCode">KO Code actual.</param>
        public ExecuteKeyObjectEx(byte device, byte connDev, byte progr, ushort koCode)
            : this()
        {
            Init(device, connDev, progr, (short)koCode);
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
                if (value != null && value.Length >= 5)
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
        [DispId(52)]
        public void Init(byte device, byte connDev, byte progr, short koCode)
        {
            FieldFT = 0x7d;
            byte[] _fc = new byte[1];
            _fc[0] = 0x8b;
            FieldFC = _fc;
            byte[] _pd = new byte[3];
            _pd[0] = 0x05;
            _pd[1] = 0x00;
            _pd[2] = 0x05;
            FieldPD = _pd;
            byte[] _info = new byte[5];
            _info[0] = device;
            _info[1] = connDev;
            _info[2] = progr;
            _info[3] = (byte)((ushort)koCode >> 8);
            _info[4] = (byte)(ushort)koCode;
            base.FieldINFO = _info;
            Device = device;
            ConnDev = connDev;
            Progr = progr;
            KOCode = koCode;
        }

        #region Sobrecarga del metodo ToString
        ///<summary>
        ///Es la sobreescritura del metodo ToString para PDU.
        ///<returns>
        ///retorna el nombre de la clase ExecuteKeyObjectEx.
        ///</returns>
        ///</summary>
        /// <amit returnVarName="ExecuteKeyObjectEx" />
        /// <amit dispId="53" />
        [DispId(53)]
        public override string ToString()
        {
            return "ExecuteKeyObjectEx";
        }
        #endregion

        #region Metodo Clone de ExecuteKeyObjectEx
        ///<summary>
        ///Metodo Clone de ExecuteKeyObjectEx permite la clonacion de los datos
        ///de la PDU actual. Devuelve un tipo IMessage.
        ///<returns>
        ///Retorna un objeto tipo IMessage con los datos clonados
        ///de la PDU ExecuteKeyObjectEx.
        ///</returns>
        ///<seealso cref="IMessage"/>
        ///</summary>
        /// <amit dispId="54" />
        [DispId(54)]
        public IMessage Clone()
        {
            ExecuteKeyObjectEx MessageCloned = new ExecuteKeyObjectEx();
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
