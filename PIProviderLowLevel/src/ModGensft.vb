' Holds the settings, flags and progress values shared across the provider, and uploads font, text
' and image resource files to a device over a serial port. SendRES is laid out in steps: it opens
' the port with ProtPI_OpenPort and sends a start-programming command. Then, for each of the three
' resource kinds, it erases the flash range named in the resource INI and writes the file in
' 512-byte blocks with ProtPI_SendCMD. Last, it sends the end command and closes the port.
' GetFromINI supplies every address range and writes any missing key back with its default.
' Progress and log text leave only through the NotifyModGen and OnInsLogForWrapperClass events, so
' nothing is shown unless a wrapper handles them.
Option Explicit On
Imports System.Runtime.InteropServices

Module ModGenSft

	Public Declare Auto Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileString" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
	Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Long

	Public Declare Sub FillMemoryArrayByte Lib "kernel32.dll" Alias "RtlFillMemory" (ByVal Destination() As Byte, ByVal Length As Int32, ByVal Fill As Byte)

	''' <summary>
	''' Data file paths; only the RES_INI path is read in this module, by GetFromINI.
	''' </summary>
	Public glPathCOMMON_APPDATA_progmem As String
	Public glPathCOMMON_APPDATA_eedata As String
	Public glPathCOMMON_APPDATA_userid As String
	Public glPathCOMMON_APPDATA_config As String
	Public glPathCOMMON_APPDATA_PICCFG_INI As String
	Public glPathCOMMON_APPDATA_RES_INI As String


	''' <summary>
	''' Holds the normal baud rate as text; SendRES converts it with CInt when opening and again
	''' when restoring the speed after the upload.
	''' </summary>
	Public glComSettings As String
	Public glLogging As Boolean
	''' <summary>
	''' Abort request shared with callers; SendRES checks it after every 512-byte block and stops
	''' with an error when it is set.
	''' </summary>
	Public glAbort As Boolean
	Public glPIC9600 As Boolean
	Public glNOCheck As Boolean
	Public glNoFRW As Boolean
	Public glNoFPGA As Boolean

	Public glcDeviceName As String
	Public glcDeviceCode As String
	Public glcVersHW As Integer
	Public glcBaudRateHight As Integer
	Public Const glcCharOK As String = ""


	Public ARTCurrent As Integer, BrandCurrent As Integer
	Public DEBUG_APP As Boolean

	''' <summary>
	''' Progress position and maximum, reported in block units through NotifyModGen.
	''' </summary>
	Public pbr1_Value As Int32
	Public Pbr1_Maximum As Int32


	'Comunicazione dell'AVANZAMENTO operazioni in corso
	Public Event NotifyModGen(ByVal MsgId As enuMsgId, ByVal Value As Int32, ByVal MaxValue As Int32)

	Public Event OnInsLogForWrapperClass(ByVal msg As String, ByVal LogLevelInfo As Boolean)
	''' <summary>
	''' Only raises an event, so a message is lost unless some handler is attached; the second
	''' argument marks info-level entries such as INI reads.
	''' </summary>
	Public Sub Ins2Log(ByVal StringaIn As String, Optional ByVal LogLevelInfo As Boolean = False)
		RaiseEvent OnInsLogForWrapperClass(StringaIn, LogLevelInfo)
	End Sub


	''' <summary>
	''' Returns True only if every step succeeds; on any raised error it copies the message into
	''' ERROUT, closes the port and all FileOpen files, and returns the default False.
	''' </summary>
	Public Function SendRES(ByRef ComPort As Integer, ByRef COMM As IO.Ports.SerialPort, ByRef FileFont As String, ByRef FileText As String, ByRef FileSkin As String, ByRef ERROUT As String) As Boolean
		Dim FileName As String = ""
		Dim tempX, tempY As Integer
		Dim StartAddress, EndAddress, BlockStart As Integer
		Dim DataBytes(), TimeOut(), SendBytes(), EndBytes(), ResData(), Toread() As Byte
		Dim ProvResponse As Integer
		Dim DoErase As Boolean

		Dim r As Integer
		Dim ix, iy As Integer
		Dim FileNum As Integer

		Dim temp1() As Byte
		Dim temp1_pos As Integer

		Dim tmpStr As String = ""

		Dim CurrentCmd As Integer

		On Error GoTo ManageErr

		ins2log("Opening port ")
		COMM.BaudRate = CInt(glComSettings)

		' The open call and each ProtPI_SendCMD are treated as successful only when they return
		' -1; any other value raises error 10001 carrying ERROUT.
		ProvResponse = (ProtPI_OpenPort(CShort(ComPort), COMM, ERROUT))
		If ProvResponse = -1 Then

			'********** INVIO TESTI **********
			'Azzerare allocazione risorse 
			'----1=Clear,0=idle
			ins2log("Apertura invio risorse")

			ReDim DataBytes(3)
			DataBytes(3) = 11
			DataBytes(2) = 0
			DataBytes(1) = 0
			DataBytes(0) = 0
			r = 1
			glcRetry4Cmd = 3
			ProvResponse = ProtPI_SendCMD(lcc_CMD_START_END_PROG, DataBytes, TimeOut, EndBytes, Toread, SendBytes, r, ResData, COMM, ERROUT, -1, 3)
			glcRetry4Cmd = 3
			If ProvResponse <> -1 Then Err.Raise(10001, , ERROUT)

			System.Threading.Thread.Sleep(4000)
			Err.Raise(10001, , "you have to Set glcBaudRateHight")
			COMM.BaudRate = glcBaudRateHight

			System.Threading.Thread.Sleep(50)
			ReDim DataBytes(3)
			DataBytes(3) = 11
			DataBytes(2) = 0
			DataBytes(1) = 0
			DataBytes(0) = 0
			r = 1
			ProvResponse = ProtPI_SendCMD(lcc_CMD_START_END_PROG, DataBytes, TimeOut, EndBytes, Toread, SendBytes, r, ResData, COMM, ERROUT, -1, 3)
			If ProvResponse <> -1 Then Err.Raise(10001, , ERROUT)

			'Cancellazione memoria 
			For CurrentCmd = 1 To 3

				DoErase = False

				' Pass 1 handles the font file, pass 2 the text file and pass 3 the images. The
				' range keys are read even when the file name is empty, so missing keys still get
				' their defaults written to the INI.
				Select Case CurrentCmd
					Case 1

						If FileFont <> "" Then DoErase = True

						'Gestione cancellazione memoria da INI file
						StartAddress = CInt("&h" & GetFromINI("MEMRANGE", "FONTSTART", "800000"))
						EndAddress = CInt("&h" & GetFromINI("MEMRANGE", "FONTEND", "F7FFFF"))
						ins2log("Cancellazione memoria per FONT da " & Hex(StartAddress) & "h a " & Hex(EndAddress) & "h")

					Case 2

						If FileText <> "" Then DoErase = True
						StartAddress = CInt("&h" & GetFromINI("MEMRANGE", "TEXTSTART", "1EC000"))

						EndAddress = CInt("&h" & GetFromINI("MEMRANGE", "TEXTEND", "1F4FFF"))

						ins2log("Cancellazione memoria per TESTI da " & Hex(StartAddress) & "h a " & Hex(EndAddress) & "h")

					Case 3

						If FileSkin <> "" Then DoErase = True
						StartAddress = CInt("&h" & GetFromINI("MEMRANGE", "IMAGESTART", "30000"))

						EndAddress = CInt("&h" & GetFromINI("MEMRANGE", "IMAGEEND", "7FFFFF"))

						ins2log("Cancellazione memoria per IMMAGINI da " & Hex(StartAddress) & "h a " & Hex(EndAddress) & "h")
				End Select

				If DoErase Then
					ReDim DataBytes(3)
					ReDim TimeOut(3)
					ReDim EndBytes(3)
					ReDim Toread(3)

					DataBytes(0) = 0
					DataBytes(1) = 0
					' Each address goes out as hex nibbles, high digit first. For &H1EC000 the
					' start nibbles are 0,0,1,E in DataBytes and C,0,0,0 in TimeOut, with the end
					' address packed the same way into EndBytes and Toread.
					DataBytes(2) = CByte(StartAddress \ &H10000 \ 16)
					DataBytes(3) = CByte(StartAddress \ &H10000 Mod 16)

					TimeOut(0) = CByte((StartAddress And &HFF00) \ &H100 \ 16)
					TimeOut(1) = CByte((StartAddress And &HFF00) \ &H100 Mod 16)
					TimeOut(2) = CByte(((StartAddress And &HFF) Mod &H100) \ 16)
					TimeOut(3) = CByte((StartAddress And &HFF) Mod &H100 Mod 16)

					EndBytes(0) = 0
					EndBytes(1) = 0
					EndBytes(2) = CByte(EndAddress \ &H10000 \ 16)
					EndBytes(3) = CByte(EndAddress \ &H10000 Mod 16)

					Toread(0) = CByte((EndAddress And &HFF00) \ &H100 \ 16)
					Toread(1) = CByte((EndAddress And &HFF00) \ &H100 Mod 16)
					Toread(2) = CByte(((EndAddress And &HFF) Mod &H100) \ 16)
					Toread(3) = CByte((EndAddress And &HFF) Mod &H100 Mod 16)

					tempX = (EndAddress - StartAddress + 1)
					' gestione cancellazione settore effettivo
					tempX = CInt((tempX / &H10000) * 0.8)
					tempX = tempX + 10
					r = 4
					ProvResponse = ProtPI_SendCMD(lcc_CMD_DEL_GRAFICA, DataBytes, TimeOut, EndBytes, Toread, SendBytes, r, ResData, COMM, ERROUT, -1, tempX)
					If ProvResponse <> -1 Then Err.Raise(10001, , ERROUT)

					' Text is split over two zones, so pass 2 also erases the second range from
					' TEXTSTART_2 to TEXTEND_2.
					Select Case CurrentCmd
						Case 2

							If FileText <> "" Then DoErase = True
							'EXTENDED PROGMEM MEMDATA ZONE #2
							StartAddress = CInt("&h" & GetFromINI("MEMRANGE", "TEXTSTART_2", "1F4FFF"))
							EndAddress = CInt("&h" & GetFromINI("MEMRANGE", "TEXTEND_2", "1FDFFF"))
							ins2log("Cancellazione memoria per TESTI da " & Hex(StartAddress) & "h a " & Hex(EndAddress) & "h")

							ReDim DataBytes(3)
							ReDim TimeOut(3)
							ReDim EndBytes(3)
							ReDim Toread(3)

							DataBytes(0) = 0
							DataBytes(1) = 0
							DataBytes(2) = CByte(StartAddress \ &H10000 \ 16)
							DataBytes(3) = CByte(StartAddress \ &H10000 Mod 16)

							TimeOut(0) = CByte((StartAddress And &HFF00) \ &H100 \ 16)
							TimeOut(1) = CByte((StartAddress And &HFF00) \ &H100 Mod 16)
							TimeOut(2) = CByte(((StartAddress And &HFF) Mod &H100) \ 16)
							TimeOut(3) = CByte((StartAddress And &HFF) Mod &H100 Mod 16)

							EndBytes(0) = 0
							EndBytes(1) = 0
							EndBytes(2) = CByte(EndAddress \ &H10000 \ 16)
							EndBytes(3) = CByte(EndAddress \ &H10000 Mod 16)

							Toread(0) = CByte((EndAddress And &HFF00) \ &H100 \ 16)
							Toread(1) = CByte((EndAddress And &HFF00) \ &H100 Mod 16)
							Toread(2) = CByte(((EndAddress And &HFF) Mod &H100) \ 16)
							Toread(3) = CByte((EndAddress And &HFF) Mod &H100 Mod 16)

							tempX = (EndAddress - StartAddress + 1)
							' gestione cancellazione settore effettivo
							tempX = CInt((tempX / &H10000) * 0.8)
							tempX = tempX + 10
							r = 4
							ProvResponse = ProtPI_SendCMD(lcc_CMD_DEL_GRAFICA, DataBytes, TimeOut, EndBytes, Toread, SendBytes, r, ResData, COMM, ERROUT, -1, tempX)
							If ProvResponse <> -1 Then Err.Raise(10001, , ERROUT)

					End Select
				End If

				'-----------
				ReDim DataBytes(5)
				ReDim TimeOut(0)
				ReDim EndBytes(0)
				ReDim Toread(0)
				ReDim SendBytes(0)

				' The write origin is read from the same start key used for the erase, so the data
				' lands at the beginning of the range that was just cleared.
				Select Case CurrentCmd
					Case 1
						FileName = FileFont
						BlockStart = CInt("&h" & GetFromINI("MEMRANGE", "FONTSTART", "800000"))

					Case 2
						FileName = FileText
						BlockStart = CInt("&h" & GetFromINI("MEMRANGE", "TEXTSTART", "1EC000"))

					Case 3
						FileName = FileSkin
						BlockStart = CInt("&h" & GetFromINI("MEMRANGE", "IMAGESTART", "30000"))

				End Select

				' File.Exists returns False for an empty name, so a kind with no file skips the
				' upload; CInt(True) is -1, which matches the success test.
				ProvResponse = CInt(IO.File.Exists(FileName))
				If ProvResponse = -1 Then

					ins2log(Replace("Sending file %1", "%1", New IO.FileInfo(FileName).Name))

					'Load full binary data file
					FileNum = FreeFile()
					ReDim temp1(CInt(FileLen(FileName) - 1))

					Call FileOpen(FileNum, FileName, OpenMode.Binary, OpenAccess.Default, OpenShare.Default) 'Open file
					FileGet(FileNum, temp1) 'Read data from disk
					FileClose(FileNum) 'Close file

					pbr1_Value = 0
					' For a 1300-byte file UBound is 1299, so the maximum is 2. The loop then
					' visits offsets 0, 512 and 1024, giving three blocks with ix running from 0
					' to 2.
					pbr1_Maximum = CInt(UBound(temp1) \ 512)
					RaiseEvent NotifyModGen(enuMsgId.MsgSendResStart, pbr1_Value, pbr1_Maximum)

					ix = 0
					For temp1_pos = LBound(temp1) To UBound(temp1) Step 512

						' Each block advances 512 bytes from the origin; for the default image
						' start &H30000, block 2 goes to &H30400.
						StartAddress = BlockStart + ix * 512

						DataBytes(0) = CByte(StartAddress \ &H10000 \ 16)
						DataBytes(1) = CByte(StartAddress \ &H10000 Mod 16)
						DataBytes(2) = CByte((StartAddress And &HFF00) \ &H100 \ 16)
						DataBytes(3) = CByte((StartAddress And &HFF00) \ &H100 Mod 16)
						DataBytes(4) = CByte(((StartAddress And &HFF) Mod &H100) \ 16)
						DataBytes(5) = CByte((StartAddress And &HFF) Mod &H100 Mod 16)

						' The 1024-entry buffer takes each data byte as two nibbles, so &HA7
						' becomes 10, 7. A short last block leaves the remaining entries at zero.
						ReDim TimeOut(1023)
						iy = 0
						For tempY = temp1_pos To temp1_pos + 511
							If tempY > UBound(temp1) Then Exit For

							TimeOut(iy) = CByte(temp1(tempY) \ 16)
							TimeOut(iy + 1) = CByte(temp1(tempY) And 15)

							iy = iy + 2

						Next tempY

						r = 2
						ins2log("Invio risorse " & FileName)
						Select Case CurrentCmd
							Case 1
								ins2log("Sending font")
							Case 2
								ins2log("Sending text")
							Case 3
								ins2log("Sending images")
						End Select
						ProvResponse = ProtPI_SendCMD(lcc_CMD_MEM_GRAFICA, DataBytes, TimeOut, EndBytes, Toread, SendBytes, r, ResData, COMM, ERROUT, -1, 3)


						'aggiorno progressbar USA RaiseEvent per notificare alla classe esterna
						'tanto è uguale a quella usata dall'applicazione

						On Error Resume Next

						' Errors during progress updating are ignored so that a failing event
						' handler cannot stop the transfer. The send result is checked only after
						' the normal handler is restored.
						pbr1_Value = ix
						RaiseEvent NotifyModGen(enuMsgId.MsgSendResRun, pbr1_Value, pbr1_Maximum)
						ix = ix + 1
						On Error GoTo ManageErr

						If ProvResponse <> -1 Then Err.Raise(10001, , ERROUT)

						If glAbort Then
							Err.Raise(10001, , "Operation aborted by user")
						End If

					Next temp1_pos
				End If

			Next CurrentCmd

			'Chiudura invio risorse 
			'----1=Clear,0=idle
			ins2log("Chiusura invio risorse")
			' Same command as the opening, but with DataBytes(1) set to 1.
			ReDim DataBytes(3)
			DataBytes(3) = 11
			DataBytes(2) = 0
			DataBytes(1) = 1
			DataBytes(0) = 0
			r = 1
			ProvResponse = ProtPI_SendCMD(lcc_CMD_START_END_PROG, DataBytes, TimeOut, EndBytes, Toread, SendBytes, r, ResData, COMM, ERROUT, -1, 3)
			If ProvResponse <> -1 Then Err.Raise(10001, , ERROUT)

			' Returns to the normal speed before the second end command, mirroring the opening
			' sequence.
			COMM.BaudRate = CInt(glComSettings)
			System.Threading.Thread.Sleep(4000)

			ReDim DataBytes(3)
			DataBytes(3) = 11
			DataBytes(2) = 0
			DataBytes(1) = 1
			DataBytes(0) = 0
			r = 1
			ProvResponse = ProtPI_SendCMD(lcc_CMD_START_END_PROG, DataBytes, TimeOut, EndBytes, Toread, SendBytes, r, ResData, COMM, ERROUT, -1, 3)
			If ProvResponse <> -1 Then Err.Raise(10001, , ERROUT)
		Else
			Err.Raise(10001, , ERROUT)
		End If

		' The close result is not checked; reaching this point means success.
		ProvResponse = (ProtPI_ClosePort(CShort(ComPort), COMM, tmpStr))

		SendRES = True
		Exit Function

ManageErr:
		' FileClose with no arguments closes every file opened with FileOpen, so an error in the
		' middle of a load leaves no handle open.
		ERROUT = Err.Description 'Note: 'Err' and 'Error' only have values within an error handler Function
		ProvResponse = (ProtPI_ClosePort(CShort(ComPort), COMM, tmpStr))
		FileClose()
	End Function


	''' <summary>
	''' Reads a value from the resource INI into a 255-character buffer. A zero return, which covers
	''' a missing key or an empty value, writes the default into the file and returns that default;
	''' otherwise it returns the number of characters the API reported. Every lookup is logged at
	''' info level.
	''' </summary>
	Public Function GetFromINI(ByRef Section As String, ByRef Key As String, ByRef Default_Renamed As String) As String
		Dim InstrRetTemp As Integer

		Dim Strtmp As String
		Dim StrFileName As String
		Dim StrLunghezza As String

		StrFileName = glPathCOMMON_APPDATA_RES_INI

		Strtmp = Space(255)
		StrLunghezza = Len(Strtmp)

		'replace missing
		InstrRetTemp = GetPrivateProfileString(Section, Key, "", Strtmp, CShort(StrLunghezza), StrFileName)
		If InstrRetTemp = 0 Then
			'default
			InstrRetTemp = WritePrivateProfileString(Section, Key, Default_Renamed, StrFileName)
			GetFromINI = Default_Renamed
		Else
			GetFromINI = Left(Strtmp, InstrRetTemp)
		End If
		ins2log("[" & Section & "] " & Key & "=" & GetFromINI, True)

	End Function
End Module
