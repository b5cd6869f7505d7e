#region Namespaces

using System;
using System.Runtime.InteropServices;

#endregion

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// State language group
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("AC7DD7E7-90F9-4b18-A1B5-1E243ACB76A0")]
    public class ResponseLingGroup : LingGroup, IMessage, IParse
    {
        /// <summary>
        /// INFO
        /// </summary>
        [DispId(50)]
        public new byte[] FieldINFO
        {
            get => base.FieldINFO;
            set
            {
                base.FieldINFO = value;

                if ((value != null) && (value.Length >= 5))
                {
                    // Set language group
                    BtLinguisticGroupCode = FieldINFO[0];

                    // Set version
                    Version = FieldINFO[1];

                    // Set release
                    Release = FieldINFO[2];

                    // Set build
                    Build = FieldINFO[3];

                    // Set total number of languages
                    TotLangNum = FieldINFO[4];
                }
            }
        }

        /// <summary>
        /// Default constructor
        /// </summary>
        public ResponseLingGroup()
        {
            // Set frame type
            FieldFT = 0x7F;

            // Set frame code
            FieldFC = new byte[] { 0x62 };

            // Set packet description
            FieldPD = new byte[] { 5, 0, 5 };

            // Set INFO
            base.FieldINFO = new byte[5];
        }

        /// <summary>
        /// Full constructor
        /// </summary>
        /// <param name="btLinguisticGroupCode"></param>
        /// <param name="version"></param>
        /// <param name="release"></param>
        /// <param name="build"></param>
        /// <param name="totLangNum"></param>
        public ResponseLingGroup(
            byte btLinguisticGroupCode,
            byte version,
            byte release,
            byte build,
            byte totLangNum)
        :
            this()
        {
            Init(
                btLinguisticGroupCode,
                version,
                release,
                build,
                totLangNum);
        }

        /// <summary>
        /// Initialize all parameters
        /// </summary>
        /// <param name="btLinguisticGroupCode"></param>
        /// <param name="version"></param>
        /// <param name="release"></param>
        /// <param name="build"></param>
        /// <param name="totLangNum"></param>
        [DispId(51)]
        public void Init(
            byte btLinguisticGroupCode,
            byte version,
            byte release,
            byte build,
            byte totLangNum)
        {
            // Set frame type
            FieldFT = 0x7F;

            // Set frame code
            FieldFC = new byte[] { 0x62 };

            // Set packet description
            FieldPD = new byte[] { 5, 0, 5 };

            // Set INFO
            base.FieldINFO = new byte[]
            {
                btLinguisticGroupCode,
                version,
                release,
                build,
                totLangNum
            };

            // Set properties
            BtLinguisticGroupCode = btLinguisticGroupCode;
            Version = version;
            Release = release;
            Build = build;
            TotLangNum = totLangNum;
        }

        /// <summary>
        /// Convert message to string
        /// </summary>
        /// <returns></returns>
        [DispId(52)]
        public new string ToString()
        {
            return "ResponseLingGroup";
        }

        /// <summary>
        /// Clone object
        /// </summary>
        /// <returns></returns>
        [DispId(53)]
        public IMessage Clone()
        {
            ResponseLingGroup clone = new ResponseLingGroup();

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
