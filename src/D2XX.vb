''' <summary>
''' The FTDI D2XX driver calls that Calmeren makes, bound to FTD2XX.DLL, with the two helpers that
''' list the attached devices. Every function returns the driver's status, 0 being FT_OK.
''' </summary>
Public Module D2XX

    ''' <summary>
    ''' VB reads &amp;H80000000 as the Integer -2147483648, whose bits are the unsigned flag the
    ''' driver expects. With it, FT_ListDevices writes only the device count into its first
    ''' argument.
    ''' </summary>
    Private Const FT_LIST_NUMBER_ONLY As Integer = &H80000000
    ''' <summary>
    ''' With this flag the first argument is a device index, and the second points at a buffer for
    ''' the result.
    ''' </summary>
    Private Const FT_LIST_BY_INDEX As Integer = &H40000000
    ''' <summary>
    ''' Serves twice: as a list flag it asks for the serial number string, and as the FT_OpenEx flag
    ''' it says the string argument is a serial number.
    ''' </summary>
    Public Const FT_OPEN_BY_SERIAL_NUMBER As Integer = 1

    ''' <summary>
    ''' Set by GetFTDeviceCount and GetFTDeviceSerialNumber.
    ''' </summary>
    Public FT_Device_Count As Integer
    ''' <summary>
    ''' Module-level, so every caller shares these fields and each call overwrites the last result.
    ''' </summary>
    Public FT_Serial_Number As String

    Private Declare Function FT_ListDevices Lib "FTD2XX.DLL" (ByRef lngCount As Integer, ByVal pvArg2 As Integer, ByVal lngFlags As Integer) As Integer
    ''' <summary>
    ''' A second binding of FT_ListDevices whose middle parameter is a ByRef Byte. Passing an
    ''' array's first element hands the driver the address it writes the string into.
    ''' </summary>
    Private Declare Function FT_ListDevicesByIndex Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByVal lngIndex As Integer, ByRef bytBuffer As Byte, ByVal lngFlags As Integer) As Integer

    Public Declare Function FT_OpenBySerialNumber Lib "FTD2XX.DLL" Alias "FT_OpenEx" (ByVal SerialNumber As String, ByVal lngFlags As Integer, ByRef lngHandle As Integer) As Integer
    Public Declare Function FT_Close Lib "FTD2XX.DLL" (ByVal lngHandle As Integer) As Integer
    Public Declare Function FT_Purge Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal lngMask As Integer) As Integer
    Public Declare Function FT_SetBaudRate Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal lngBaudRate As Integer) As Integer
    Public Declare Function FT_SetDataCharacteristics Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal byWordLength As Byte, ByVal byStopBits As Byte, ByVal byParity As Byte) As Integer
    Public Declare Function FT_SetFlowControl Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal intFlowControl As Short, ByVal byXonChar As Byte, ByVal byXoffChar As Byte) As Integer
    Public Declare Function FT_SetTimeouts Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal lngReadTimeout As Integer, ByVal lngWriteTimeout As Integer) As Integer
    Public Declare Function FT_SetEventNotification Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByVal lngEventMask As Integer, ByVal lngEvent As Integer) As Integer
    Public Declare Function FT_Write_Bytes Lib "FTD2XX.DLL" Alias "FT_Write" (ByVal lngHandle As Integer, ByRef lpszBuffer As Byte, ByVal lngBufferSize As Integer, ByRef lngBytesWritten As Integer) As Integer
    Public Declare Function FT_GetStatus Lib "FTD2XX.DLL" (ByVal lngHandle As Integer, ByRef lngRxBytes As Integer, ByRef lngTxBytes As Integer, ByRef lngEventsDWord As Integer) As Integer
    Public Declare Function FT_Read_Bytes Lib "FTD2XX.DLL" Alias "FT_Read" (ByVal lngHandle As Integer, ByRef lpszBuffer As Byte, ByVal lngBufferSize As Integer, ByRef lngBytesReturned As Integer) As Integer

    ''' <summary>
    ''' The driver signals an event made here for the conditions given to FT_SetEventNotification,
    ''' and WaitForSingleObject blocks on it for up to the given milliseconds.
    ''' </summary>
    Public Declare Function CreateEvent Lib "kernel32" Alias "CreateEventA" (ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As Integer
    Public Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer

    ''' <summary>
    ''' Returns the number of attached devices, 0 when the driver cannot list them.
    ''' </summary>
    Public Function GetFTDeviceCount() As Integer
        ' The count is written straight into the shared field, and on any nonzero status it is
        ' reset to 0 so no stale count is returned.
        If FT_ListDevices(FT_Device_Count, 0, FT_LIST_NUMBER_ONLY) <> 0 Then
            FT_Device_Count = 0
        End If
        Return FT_Device_Count
    End Function

    ''' <summary>
    ''' Reads the serial number of the device at the index into FT_Serial_Number and returns the
    ''' driver's status.
    ''' </summary>
    Public Function GetFTDeviceSerialNumber(ByVal iDeviceIndex As Integer) As Integer
        Dim buffer(63) As Byte
        Dim ftStatus As Integer = FT_ListDevicesByIndex(iDeviceIndex, buffer(0), FT_LIST_BY_INDEX Or FT_OPEN_BY_SERIAL_NUMBER)
        ' The driver leaves a NUL-terminated string in the 64-byte buffer, and splitting at Chr(0)
        ' keeps the text before the first NUL. The field is set whatever the status, so callers
        ' check the returned status first.
        FT_Serial_Number = System.Text.Encoding.ASCII.GetString(buffer).Split(Chr(0))(0)
        Return ftStatus
    End Function

End Module
