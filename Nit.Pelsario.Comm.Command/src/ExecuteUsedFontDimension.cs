using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
  ///<summary>
  ///Mensaje Execute de Used Font Dimension
  ///Por archivo xml.
  ///<?xml version="1.0" encoding="utf-8" ?>
  ///<commands>
  ///		<command class="ExecuteUsedFontDimension">
  ///			<fc>68</fc>
  ///			<pd>1</pd>
  ///			<info>00</info>
  ///		</command>
  ///</commands>
  ///<seealso cref="UsedFontDimension"/>
  ///<seealso cref="IMessage"/>
  /// <amit interface="8AB76E7F-1DAC-4FBA-8E26-F865736093A4" />
  /// <amit guid="F2C8AA3B-45E1-42a7-B367-9A2C2D1C24B9" />
  /// <amit sdoName="ExecuteUsedFontDimension" />
  ///</summary>
  [ClassInterface(ClassInterfaceType.AutoDual)]
  [Guid("F2C8AA3B-45E1-42a7-B367-9A2C2D1C24B9")]
	public class ExecuteUsedFontDimension : UsedFontDimension, IMessage, IParse
	{
    #region Constructor de ExecuteUsedFontDimension
		///<summary>
		///Constructor de la clase de ExecuteUsedFontDimension
		///</summary>
    public ExecuteUsedFontDimension()
    {
      this.FieldFT = 0x7d;
      byte[] _fc = new byte[1];
      _fc[0] = 0x68;
      this.FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x01;
      this.FieldPD=_pd;
      byte[] _info=new byte[1];
      this.FieldINFO=_info;
    }

    ///<summary>
    ///Constructor de ExecuteUsedFontDimension con parametros
    ///</summary>
    /// <amit paramName="increasingValues" varName="increasingValues" />
    public ExecuteUsedFontDimension(byte increasingValues) : this()
		{
      Init(increasingValues);
		}
    #endregion

    #region Metodo Init de ExecuteUsedFontDimension
    ///<summary>
    ///Metodo empleado para inicializar el PDU
    ///con parametros
    ///<param name="increasingValues">De tipo byte.</param>
    ///</summary>
    /// <amit paramName="increasingValues" varName="increasingValues" />
    /// <amit dispId="50" />
    [DispId(50)]
		public void Init(byte increasingValues)
		{
      byte[] _fc = new byte[1];
      _fc[0] = 0x68;
      this.FieldFC = _fc;
      byte[] _pd = new byte[1];
      _pd[0] = 0x01;
      this.FieldPD=_pd;
      byte[] _info=new byte[1];
      _info[0] = increasingValues;
      this.FieldINFO=_info;
      this.IncreasingValues = increasingValues;
		}
    #endregion

    #region Sobrecarga del metodo ToString
		///<summary>
		///Es la sobreescritura del metodo ToString para PDU.
        ///<returns>
        ///Nombre de la clase ExecuteUsedFontDimension.
        ///</returns>
		///</summary>
    /// <amit returnVarName="ExecuteUsedFontDimension" />
    /// <amit dispId="51" />
    [DispId(51)]
		public override string ToString()
		{
			return "ExecuteUsedFontDimension";
		}
    #endregion

    #region Metodo Clone de ExecuteUsedFontDimension
    ///<summary>
    ///Metodo clone, permite la clonacion de la clase
    ///devuelve un objeto de tipo IMessage con los datos clonados
    ///del objeto ExecuteUsedFontDimension
    ///</summary>
    /// <amit dispId="52" />
    [DispId(52)]
    public IMessage Clone()
    {
      ExecuteUsedFontDimension MessageCloned=new ExecuteUsedFontDimension();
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
