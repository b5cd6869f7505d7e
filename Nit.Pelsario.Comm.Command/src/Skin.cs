using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Summary description for Skin.
	/// </summary>
	[Guid("FD09DB5F-E51C-41f1-B35E-D0706743BCD6")]
	public class Skin : Message, IMessage, IParse
	{
		#region Attributs

		/// <summary>BT Skin Code</summary>
		private byte _BTSkinCode;

		/// <summary>Version</summary>
		private byte _Version;		

		/// <summary>Release</summary>
		private byte _Release;

		/// <summary>Build</summary>
		private byte _Build;									

		/// <summary>Background Color</summary>
		private UInt32 _BGColor;									

		/// <summary>Foreground Color</summary>
		private UInt32 _FGColor;

		#endregion

		#region Constructeur

		/// <summary>
		/// Constructeur par defaut.
		/// </summary>
		public Skin() 
		{
		}

		#endregion

		#region Accesseurs

		[DispId(40)]
		public byte BTSkinCode
		{
			get
			{
				return _BTSkinCode;
			}
			internal set
			{
				_BTSkinCode = value;
			}
		}
		
		[DispId(41)]
		public byte Version
		{
			get
			{
				return _Version;
			}
			internal set
			{
				_Version = value;
			}
		}
	
		[DispId(42)]
		public byte Release
		{
			get
			{
				return _Release;
			}
			internal set
			{
				_Release = value;
			}
		}
	
		[DispId(43)]
		public byte Build
		{
			get
			{
				return _Build;
			}
			internal set
			{
				_Build = value;
			}
		}
	
		[DispId(50)]
		public UInt32 BGColor
		{
			get
			{
				return _BGColor;
			}
			internal set
			{
				_BGColor = value;
			}
		}
		
		[DispId(51)]
		public UInt32 FGColor
		{
			get
			{
				return _FGColor;
			}
			internal set
			{
				_FGColor = value;
			}
		}

		#endregion

		#region Properties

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
				if ((value != null) && (value.Length >= 4))
				{
					BTSkinCode = FieldINFO[0];
					Version = FieldINFO[1];
					Release = FieldINFO[2];
					Build = FieldINFO[3];
				}
			}
		}



		#endregion

		#region IMessage Membres

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(45)]
		public new string ToString()
		{
			return "Skin";
		}

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(46)]
		public new IMessage Clone()
		{
			Skin retour = new Skin();
			retour.FieldFT = FieldFT;
			retour.FieldFC = (FieldFC != null) ? (Byte[])FieldFC.Clone() : null;
			#region Copie de FieldPD

			Byte[]	buffFieldPD	= null;			// Buffer du FieldPD
			
			// Copie le FieldPD
			if (FieldPD != null)
			{
				buffFieldPD = new Byte[FieldPD.Length];
				for (int i=0; i<FieldPD.Length; i++)
				{
					buffFieldPD[i] = FieldPD[i];
				}
			}
			retour.FieldPD = buffFieldPD;

			#endregion

			#region Copie de FieldINFO

			Byte[]	buffFieldINFO	= null;			// Buffer du FieldINFO
		
			// Copie le FieldINFO
			if (FieldINFO != null)
			{
				buffFieldINFO= new Byte[FieldINFO.Length];
				for (int i=0; i<FieldINFO.Length; i++)
				{
					buffFieldINFO[i] = FieldINFO[i];
				}
			}
			retour.FieldINFO = buffFieldINFO;

			#endregion

			return retour;
		}

		#endregion
	}

	/// <summary>
	/// Summary description for AskSkin.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("D146A3F7-BA72-4429-A124-0871F91A2E79")]
	public class AskSkin : Skin, IMessage, IParse
	{
		#region Constructeur

		/// <summary>
		/// Constructeur par defaut.
		/// </summary>
		public AskSkin()
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Ask;

			// FC
			FieldFC = new Byte[1];
			FieldFC[0] = 100;	// MA_SKIN
		
			// PD
			FieldPD = new Byte[1];	// ACTION_GET_SKIN_PROPERTIES
			FieldPD[0] = 0;	
		}

		#endregion

		#region IMessage Membres

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(50)]
		public new string ToString()
		{
			return "AskSkin";
		}

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(51)]
		public new IMessage Clone()
		{
			AskSkin retour = new AskSkin();
			#region Copie de FieldPD

			Byte[]	buffFieldPD	= null;			// Buffer du FieldPD
			
			// Copie le FieldPD
			if (FieldPD != null)
			{
				buffFieldPD = new Byte[FieldPD.Length];
				for (int i=0; i<FieldPD.Length; i++)
				{
					buffFieldPD[i] = FieldPD[i];
				}
			}
			retour.FieldPD = buffFieldPD;

			#endregion

			#region Copie de FieldINFO

			Byte[]	buffFieldINFO	= null;			// Buffer du FieldINFO
		
			// Copie le FieldINFO
			if (FieldINFO != null)
			{
				buffFieldINFO= new Byte[FieldINFO.Length];
				for (int i=0; i<FieldINFO.Length; i++)
				{
					buffFieldINFO[i] = FieldINFO[i];
				}
			}
			retour.FieldINFO = buffFieldINFO;

			#endregion

			return retour;
		}
		#endregion
	}

	/// <summary>
	/// Summary description for ResponseSkin.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("E9AC0FA1-2D5B-4bee-A0AA-392A8040F8BE")]
	public class ResponseSkin : Skin, IMessage, IParse
{
		#region Constructeur

		/// <summary>
		/// Constructeur par defaut.
		/// </summary>
		public ResponseSkin()
		{
			// FT
			FieldFT = (byte)FieldFTEnum.Response;

			// FC
			FieldFC = new Byte[1];
			FieldFC[0] = 100;	// MA_SKIN
		
			// PD
			FieldPD = new Byte[1];	// ACTION_GET_SKIN_PROPERTIES
			FieldPD[0] = 4;	// Longueur des données
			
			FieldINFO = new Byte[4];
		}

		/// <summary>
		/// Constructeur à partir de valeurs spécifiées.
		/// </summary>
		public ResponseSkin(byte btSkinCode, byte version, byte release, byte build) : this()
		{
			Init(btSkinCode, version, release, build);
		}

		#endregion

		/// <summary>
		/// Constructeur
		/// </summary>
		[DispId(50)]
		public void Init(byte btSkinCode, byte version, byte release, byte build)
		{
			// FC
			FieldFC = new Byte[1];
			FieldFC[0] = 100;	// MA_SKIN
			
			FieldPD = new Byte[1];	// ACTION_GET_SKIN_PROPERTIES
			FieldPD[0] = 4;	

			FieldINFO = new Byte[4];
			FieldINFO[0] = btSkinCode;
			FieldINFO[1] = version;
			FieldINFO[2] = release;
			FieldINFO[3] = build;
			BTSkinCode = btSkinCode;
			Version = version;
			Release = release;
			Build = build;
		}

		#region IMessage Membres

		/// <summary>
		/// Retourne une description de l'objet.
		/// </summary>
		/// <returns>Retourne une string.</returns>
		[DispId(51)]
		public new string ToString()
		{
			return "ResponseSkin";
		}

		/// <summary>
		/// Clone l'objet,
		/// le nouvel objet retourné est équivalent à this.
		/// </summary>
		/// <returns>Retourne un IMessage.</returns>
		[DispId(52)]
		public new IMessage Clone()
		{
			ResponseSkin retour = new ResponseSkin();
			#region Copie de FieldPD

			Byte[]	buffFieldPD	= null;			// Buffer du FieldPD
			
			// Copie le FieldPD
			if (FieldPD != null)
			{
				buffFieldPD = new Byte[FieldPD.Length];
				for (int i=0; i<FieldPD.Length; i++)
				{
					buffFieldPD[i] = FieldPD[i];
				}
			}
			retour.FieldPD = buffFieldPD;

			#endregion

			#region Copie de FieldINFO

			Byte[]	buffFieldINFO	= null;			// Buffer du FieldINFO
		
			// Copie le FieldINFO
			if (FieldINFO != null)
			{
				buffFieldINFO= new Byte[FieldINFO.Length];
				for (int i=0; i<FieldINFO.Length; i++)
				{
					buffFieldINFO[i] = FieldINFO[i];
				}
			}
			retour.FieldINFO = buffFieldINFO;

			#endregion

			return retour;
		}
		#endregion
	}
}
