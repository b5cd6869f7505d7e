#region Namespaces

using System;
using System.Runtime.InteropServices;

#endregion

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// On board chars
    /// </summary>
    [Guid("566A12CD-32EC-4496-A08D-67FA19E05791")]
    public class OnBoardChars : Message, IMessage, IParse
    {
        byte tbl;
        byte[] bitw;

        /// <summary>
        /// Table
        /// </summary>
        [DispId(40)]
        public byte Table
        {
            get { return tbl; }
            internal set { tbl = value; }
        }

        /// <summary>
        /// Bitwise character presence
        /// </summary>
        [DispId(41)]
        public byte[] BitwiseCharpresence
        {
            get { return bitw; }
            internal set { bitw = value; }
        }

        /// <summary>
        /// Field info
        /// </summary>
        [DispId(42)]
        public new byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                base.FieldINFO = value;

                if ((value != null) && (value.Length >= 1))
                {
                    Table = FieldINFO[0];
                    BitwiseCharpresence = new byte[value.Length - 1];
                    for (int i = 0; i < BitwiseCharpresence.Length; i++)
                        BitwiseCharpresence[i] = FieldINFO[i + 1];
                }
            }
        }

        /// <summary>
        /// Default constructor
        /// </summary>
        public OnBoardChars()
        {
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(43)]
        public new string ToString()
        {
            return "OnBoardChars";
        }

        /// <summary>
        /// Clone object
        /// </summary>
        /// <returns></returns>
        [DispId(44)]
        public IMessage Clone()
        {
            OnBoardChars clone = new OnBoardChars();

            byte[] bytes = null;

            if (FieldPD != null)
            {
                bytes = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++) bytes[i] = FieldPD[i];
            }

            clone.FieldPD = bytes;

            bytes = null;

            if (FieldINFO != null)
            {
                bytes = new byte[FieldINFO.Length];

                for (int i = 0; i < FieldINFO.Length; i++) bytes[i] = FieldINFO[i];
            }

            clone.FieldINFO = bytes;

            return clone;
        }
    }

    /// <summary>
    /// Ask on board chars
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("F1E1ABAE-0A1A-42d1-A9B2-D63853B845D7")]
    public class AskOnBoardChars : OnBoardChars, IMessage, IParse
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        public AskOnBoardChars()
        {
            // Set frame type
            FieldFT = 0x7E;
            // Set frame code
            FieldFC = new byte[1] { 0x76 };
            // Set packet description
            FieldPD = new byte[] { 0 };
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(50)]
        public new string ToString()
        {
            return "AskOnBoardChars";
        }

        /// <summary>
        /// Clone object
        /// </summary>
        /// <returns></returns>
        [DispId(51)]
        public IMessage Clone()
        {
            AskOnBoardChars clone = new AskOnBoardChars();

            byte[] bytes = null;

            if (FieldPD != null)
            {
                bytes = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++) bytes[i] = FieldPD[i];
            }

            clone.FieldPD = bytes;

            bytes = null;

            if (FieldINFO != null)
            {
                bytes = new byte[FieldINFO.Length];

                for (int i = 0; i < FieldINFO.Length; i++) bytes[i] = FieldINFO[i];
            }

            clone.FieldINFO = bytes;

            return clone;
        }
    }

    /// <summary>
    /// Response on board
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("14AC1C21-2FF9-49ca-BD6F-904854687856")]
    public class ResponseOnBoardChars : OnBoardChars, IMessage, IParse
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        public ResponseOnBoardChars()
        {
            // Set frame type
            FieldFT = 0x7F;
            // Set frame code
            FieldFC = new byte[1] { 0x76 };
            // Set format
            FieldPD = new byte[] { 5, 0, 33 };

            FieldINFO = new byte[33];
        }

        /// <summary>
        /// Full dependency constructor
        /// </summary>
        /// <param name="table"></param>
        /// <param name="bitwiseCharPresence"></param>
        public ResponseOnBoardChars(byte table, byte[] bitwiseCharPresence)
            : this()
        {
            Init(table, bitwiseCharPresence);
        }

        /// <summary>
        /// Initialize given an incomming message
        /// </summary>
        /// <param name="table"></param>
        /// <param name="bitwiseCharPresence"></param>
        [DispId(50)]
        public void Init(byte table, byte[] bitwiseCharPresence)
        {
            // Set frame code
            FieldFC = new byte[1] { 0x76 };
            // Set format
            FieldPD = new byte[] { 5, 0, 33 };
            // Prepare INFO
            byte[] inf = new byte[33];
            inf[0] = table;
            for (int i = 0; i < bitwiseCharPresence.Length; i++) inf[i + 1] = bitwiseCharPresence[i];
            FieldINFO = inf;
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(51)]
        public new string ToString()
        {
            return "ResponseOnBoardChars";
        }

        /// <summary>
        /// Clone object
        /// </summary>
        /// <returns></returns>
        [DispId(52)]
        public IMessage Clone()
        {
            ResponseOnBoardChars clone = new ResponseOnBoardChars();

            byte[] bytes = null;

            if (FieldPD != null)
            {
                bytes = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++) bytes[i] = FieldPD[i];
            }

            clone.FieldPD = bytes;

            bytes = null;

            if (FieldINFO != null)
            {
                bytes = new byte[FieldINFO.Length];

                for (int i = 0; i < FieldINFO.Length; i++) bytes[i] = FieldINFO[i];
            }

            clone.FieldINFO = bytes;

            return clone;
        }
    }

    /// <summary>
    /// Execute On Board
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("0577F77B-5724-49f8-A67D-A0102FD35204")]
    public class ExecuteOnBoardChars : OnBoardChars, IMessage, IParse
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        public ExecuteOnBoardChars()
        {
            // Set frame type
            FieldFT = 0x7D;
            // Set frame code
            FieldFC = new byte[1] { 0x76 };
            // Set format
            FieldPD = new byte[] { 5, 0, 33 };

            FieldINFO = new byte[33];
        }

        /// <summary>
        /// Full dependency constructor
        /// </summary>
        /// <param name="table"></param>
        /// <param name="bitwiseCharPresence"></param>
        public ExecuteOnBoardChars(byte table, byte[] bitwiseCharPresence)
            : this()
        {
            Init(table, bitwiseCharPresence);
        }

        /// <summary>
        /// Initialize given an incomming message
        /// </summary>
        /// <param name="table"></param>
        /// <param name="bitwiseCharPresence"></param>
        [DispId(50)]
        public void Init(byte table, byte[] bitwiseCharPresence)
        {
            // Set frame code
            FieldFC = new byte[1] { 0x76 };
            // Set format
            FieldPD = new byte[] { 5, 0, 33 };
            // Prepare INFO
            byte[] inf = new byte[33];
            inf[0] = table;
            for (int i = 0; i < bitwiseCharPresence.Length; i++) inf[i + 1] = bitwiseCharPresence[i];
            FieldINFO = inf;
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(51)]
        public new string ToString()
        {
            return "ExecuteOnBoardChars";
        }

        /// <summary>
        /// Clone object
        /// </summary>
        /// <returns></returns>
        [DispId(52)]
        public IMessage Clone()
        {
            ExecuteOnBoardChars clone = new ExecuteOnBoardChars();

            byte[] bytes = null;

            if (FieldPD != null)
            {
                bytes = new byte[FieldPD.Length];

                for (int i = 0; i < FieldPD.Length; i++) bytes[i] = FieldPD[i];
            }

            clone.FieldPD = bytes;

            bytes = null;

            if (FieldINFO != null)
            {
                bytes = new byte[FieldINFO.Length];

                for (int i = 0; i < FieldINFO.Length; i++) bytes[i] = FieldINFO[i];
            }

            clone.FieldINFO = bytes;

            return clone;
        }
    }
}
