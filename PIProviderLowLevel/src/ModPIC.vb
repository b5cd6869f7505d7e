Option Explicit On
Imports System.Runtime.InteropServices

Friend Module ModPIC

	'----Structure Declarations------------------------------------------------------------
	Public Structure PICBOOT
		Dim PortHandle As Integer '=, output variable of OpenPic function
		Dim BitRate As Integer
		Dim COMMPORT As String
		Dim CommTimeOut As Integer
		'''''''' FRAMEWORK VARIABLES:
		Dim MaxPacketSize As Byte '=0, output variable of OpenPic function
		Dim MaxRetry As Short '=3, used for SendGetPacket function
		Dim DeviceMode As Byte '=65, 1-enhanced active high, etc
		Dim DeviceType As Byte '=42, available character generators, etc
		Dim DeviceName As String
		Dim DeviceCode As String
		Dim DeviceWrtBlock As Byte '=255, write block size
		Dim DeviceRdBlock As Byte '=255, read block size
		Dim DeviceErsBlock As Byte '=255, will be set to 255 and used
		Dim DevBytesPerAddr As Byte ' 16  BTPICMCXX and BTPICMTXX devices alwyas have 1 instr =2 bytes
		Dim DebugLevel As Integer '=65535, mask for the type of debugg needed

		'''''''' USER INPUT (file) VARIABLES:
		Dim InFileName As String
		Dim OutFileName As String
		'----------optional----------------------------------
		Dim ProgMemFile As String
		Dim EEDataFile As String
		Dim UserIDFile As String
		Dim ConfigFile As String
		Dim EditorFile As String
		Dim ErrorLogFile As String
		'''''''' INTERIM VARIABLES:
		Dim ProgMemAddrH As Integer
		Dim ProgMemAddrL As Integer
		Dim EEDataAddrH As Integer
		Dim EEDataAddrL As Integer
		Dim ConfigAddrH As Integer
		Dim ConfigAddrL As Integer
		Dim UserIDAddrH As Integer
		Dim UserIDAddrL As Integer

	End Structure
	Public PicBootS As PICBOOT

	''' <summary>
	''' Passed ByRef to ReadPIC, WritePIC and VerifyPIC. Field order and types therefore form the
	''' layout the DLL reads, so do not reorder or retype these fields.
	''' </summary>
	Public Structure PIC
		Dim BootCmd As Byte
		Dim BootDatLen As Byte
		Dim BootAddr As Integer
		Dim BytesPerBlock As Byte
		Dim BytesPerAddr As Byte
		Dim MaxRetrys As Short
	End Structure
	Public bpic As PIC

	Public MyFlag As Byte
	Public TimeOutFlag As Byte
	Public AbortFlag As Byte

	'------------------------------------------------
	Public DataPacket(256) As Byte
	Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
	Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

	''' <summary>
	''' Reads from the PICCFG ini file using the Private Ansi declaration above, which takes
	''' precedence inside this module. At most 19 characters come back, because nSize is 20 and that
	''' keeps the terminator inside the 54-space buffer. The result is cut at the first null, and a
	''' missing key gives an empty string.
	''' </summary>
	Public Function GetSetting_Renamed(ByRef INISection As String, ByRef INIKey As String) As String
		Dim ret As String
		Dim RetLen As Integer
		Dim INIRecord As String

		INIRecord = "                                                      "
		RetLen = GetPrivateProfileString(INISection, INIKey, "", INIRecord, 20, glPathCOMMON_APPDATA_PICCFG_INI)
		ret = Mid(INIRecord, 1, InStr(1, INIRecord, vbNullChar) - 1)
		ins2log("[" & INISection & "] " & INIKey & "=" & ret, True)
		GetSetting_Renamed = ret
	End Function

	''' <summary>
	''' Example: (255, 4) gives "00FF" and (&amp;H12345, 4) keeps the last digits, "2345". A
	''' negative value uses the two's-complement form from Hex, so (-1, 4) gives "FFFF".
	''' </summary>
	Function Dec2Hex(ByRef MyInteger As Object, ByRef MyWidth As Object) As String
		'Purpose: converts a positive integer to a hexadecimal string
		'Inputs: MyInteger to be converted to a Hex string
		' MyWidth, how many spaces should be used for the output
		'Outputs: a string containing the Hexadecimal number
		' Note: Function returns the last MyWidth digits of the Hex number
		' This has no effect unless Hex output is more than MyWidth
		Dim TempString As String
		Dim tempW As Integer
		Dim tempV As Integer
		tempW = CInt(MyWidth)
		tempV = CInt(MyInteger)
		TempString = Hex(tempV)
		If Len(TempString) > tempW Then
			Dec2Hex = Mid(TempString, Len(TempString) - tempW + 1, tempW)
		Else
			Do Until Len(TempString) = tempW
				TempString = "0" & TempString
			Loop
			Dec2Hex = TempString
		End If
	End Function

	''' <summary>
	''' Each ByRef "As Byte" parameter takes the first element of a byte array, such as
	''' DataPacket(0), which passes the buffer's address. The buffer must be at least as long as the
	''' byte count passed with it.
	''' </summary>
	Public Declare Function SendPacket Lib "BTPICBOOT.dll" (ByVal hComPort As Integer, ByRef PacketData As Byte, ByVal NumOfBytes As Short) As Short
	Public Declare Function GetPacket Lib "BTPICBOOT.dll" (ByVal hComPort As Integer, ByRef PacketData As Byte, ByVal NumOfBytesLim As Short) As Short
	Public Declare Function OpenPIC Lib "BTPICBOOT.dll" (ByVal ComPort As String, ByVal BitRate As Integer, ByVal ReadTimeOut As Integer) As Integer
	Public Declare Function ClosePIC Lib "BTPICBOOT.dll" (ByVal hComPort As Integer) As Short
	Public Declare Function SendGetPacket Lib "BTPICBOOT.dll" (ByVal hComPort As Integer, ByRef PacketData As Byte, ByVal NumOfBytes As Short, ByVal NumOfBytesLim As Short, ByVal NumOfRetrys As Short) As Short
	Public Declare Function ReadPIC Lib "BTPICBOOT.dll" (ByVal hComPort As Integer, ByRef LPpic As PIC, ByRef MemData As Byte) As Short
	Public Declare Function WritePIC Lib "BTPICBOOT.dll" (ByVal hComPort As Integer, ByRef LPpic As PIC, ByRef MemData As Byte) As Short
	Public Declare Function VerifyPIC Lib "BTPICBOOT.dll" (ByVal hComPort As Integer, ByRef LPpic As PIC, ByRef MemData As Byte) As Short
End Module
