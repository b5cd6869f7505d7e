' Numbers message identifiers 0 through 16 for errors, download progress, device and port state,
' and the erase and send phases.
Imports System.Resources

''' <summary>
''' Explicit values keep each member's integer stable even if members are reordered.
''' </summary>
Public Enum enuMsgId As Integer
    MsgGenericError = 0
    MsgNotFileDWN = 1
    MsgStartDWN = 2
    MsgStopDWN = 3
    MsgDeviceNotReady = 4
    MsgPortNotOpen = 5
    MsgRowFormatErrorMakeImage = 6
    MsgRowMakeImage = 7
    MsgRowDWN = 8
    MsgFileFormatNotCorrect = 9
    MsgReadingFile = 10
    MsgEraseRangeDevMemPICStart = 11
    MsgEraseRangeDevMemPICRun = 12
    MsgSendAltroStart = 13
    MsgSendAltroRun = 14
    MsgSendResStart = 15
    MsgSendResRun = 16
End Enum
