''' <summary>
''' Declares the SiUSBXp.DLL functions that modSTM9 and modSiDevice call: device count and product
''' string, open and close, baud rate, timeouts, read, write, receive-queue check, flow-control
''' lines, break, buffer flush and library version. SI_Open returns a handle through its ByRef
''' argument, and most of the other calls take that handle as their first argument.
''' SI_GetNumDevices, SI_GetProductString, SI_SetTimeouts and SI_GetDLLVersion do not take it. Every
''' function returns an Integer status, and the callers shown discard it by using Call.
''' </summary>
Module modSiUSBXp

    Public Declare Function SI_GetNumDevices Lib "SiUSBXp.DLL" (ByRef NumDevices As Integer) As Integer
    ''' <summary>
    ''' A buffer is passed as a ByRef first element. Callers pass element 0 of an array big enough
    ''' for the transfer, as buf_product_string(0) and A(0) do.
    ''' </summary>
    Public Declare Function SI_GetProductString Lib "SiUSBXp.DLL" (ByVal DeviceNum As Integer, ByRef DeviceString As Byte, ByVal Options As Integer) As Integer
    Public Declare Function SI_Open Lib "SiUSBXp.DLL" (ByVal DeviceNum As Integer, ByRef cyHandle As Integer) As Integer
    Public Declare Function SI_Close Lib "SiUSBXp.DLL" (ByVal cyHandle As Integer) As Integer
    Public Declare Function SI_SetBaudRate Lib "SiUSBXp.DLL" (ByVal cyHandle As Integer, ByVal dwBaudRate As Integer) As Integer
    Public Declare Function SI_SetTimeouts Lib "SiUSBXp.DLL" (ByVal ReadTimeout As Integer, ByVal WriteTimeout As Integer) As Integer
    Public Declare Function SI_Read Lib "SiUSBXp.DLL" (ByVal cyHandle As Integer, ByRef lpBuffer As Byte, ByVal dwBytesToRead As Integer, ByRef lpdwBytesReturned As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function SI_CheckRXQueue Lib "SiUSBXp.DLL" (ByVal cyHandle As Integer, ByRef NumBytesInQueue As Long, ByRef QueueStatus As Integer) As Integer
    Public Declare Function SI_SetFlowControl Lib "SiUSBXp.DLL" (ByVal cyHandle As Integer, ByVal bCTS_MaskCode As Integer, ByVal bRTS_MaskCode As Integer, ByVal bDTR_MaskCode As Integer, ByVal bDSRMaskCode As Integer, ByVal bDCD_MaskCode As Integer, ByVal bFlowXonXoff As Integer) As Integer
    Public Declare Function SI_Write Lib "SiUSBXp.DLL" (ByVal cyHandle As Integer, ByRef lpBuffer As Byte, ByVal dwBytesToWrite As Integer, ByRef lpdwBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function SI_SetBreak Lib "SiUSBXp.DLL" (ByVal cyHandle As Integer, ByVal wBreakState As Integer) As Integer
    Public Declare Function SI_FlushBuffers Lib "SiUSBXp.DLL" (ByVal cyHandle As Integer, ByVal FlushTransmit As Byte, ByVal FlushReceive As Byte) As Integer
    Public Declare Function SI_GetDLLVersion Lib "SiUSBXp.DLL" (ByRef highVersion As Integer, ByRef lowVersion As Integer) As Integer

End Module
