''' <summary>
''' The errors the logger and its driver report. Each D2XX status that CheckStatus maps has its own
''' nested type, and the logger's own replies raise the command, parameter and setting errors.
''' </summary>
Public Class CalmerenException
    Inherits Exception

    ''' <summary>
    ''' Every nested type below derives from this class, so a handler for CalmerenException, like
    ''' the one in Program.Main, catches all of them. Each keeps only a message and no inner
    ''' exception.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Has only a fixed-text constructor, so the raising code cannot add detail, unlike the types
    ''' that also take a message.
    ''' </summary>
    Public Class OtherErrorException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The driver reported an error.")
        End Sub
    End Class

    Public Class InvalidHandleException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The device handle is not valid.")
        End Sub
    End Class

    ''' <summary>
    ''' The parameterless constructor gives a fixed text, and the overload lets the raising code
    ''' give its own text in place of it.
    ''' </summary>
    Public Class DeviceNotFoundException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The device was not found.")
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class DeviceNotOpenedException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The device could not be opened.")
        End Sub
    End Class

    Public Class IOErrorException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("An input/output error occurred on the device.")
        End Sub
    End Class

    Public Class InsufficientResourcesException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("There are not enough resources to talk to the device.")
        End Sub
    End Class

    ''' <summary>
    ''' Same pair as DeviceNotFoundException: fixed text by default, or the caller's own text
    ''' through the overload.
    ''' </summary>
    Public Class InvalidParameterException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("A parameter is not valid.")
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class InvalidBaudRateException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The baud rate is not valid.")
        End Sub
    End Class

    Public Class DeviceNotOpenedForEraseException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The device is not opened for erase.")
        End Sub
    End Class

    Public Class DeviceNotOpenedForWriteException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The device is not opened for write.")
        End Sub
    End Class

    Public Class FailedToWriteDeviceException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("Failed to write to the device.")
        End Sub
    End Class

    ''' <summary>
    ''' EEPROMReadFailed through EEPROMNotProgrammed cover the chip's read, write, erase and
    ''' presence failures, each with only a fixed message.
    ''' </summary>
    Public Class EEPROMReadFailedException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("Reading the EEPROM failed.")
        End Sub
    End Class

    Public Class EEPROMWriteFailedException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("Writing the EEPROM failed.")
        End Sub
    End Class

    Public Class EEPROMEraseFailedException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("Erasing the EEPROM failed.")
        End Sub
    End Class

    Public Class EEPROMNotPresentException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The EEPROM is not present.")
        End Sub
    End Class

    Public Class EEPROMNotProgrammedException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The EEPROM is not programmed.")
        End Sub
    End Class

    Public Class InvalidArgsException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The arguments are not valid.")
        End Sub
    End Class

    ''' <summary>
    ''' Being nested, this type's full name is CalmerenException.NotSupportedException. Inside this
    ''' class the short name hides System.NotSupportedException, while code elsewhere that catches
    ''' the short name gets the System type unless it qualifies it.
    ''' </summary>
    Public Class NotSupportedException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The operation is not supported.")
        End Sub
    End Class

    ''' <summary>
    ''' Has no parameterless constructor, so every raise must supply its own message.
    ''' </summary>
    Public Class DeviceNotRespondingException
        Inherits CalmerenException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Kept apart from the checksum type below, so a handler can tell a reply with a wrong shape
    ''' from one that fails its checksum.
    ''' </summary>
    Public Class InvalidCommandStructureException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The device's reply is not a valid command.")
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Inherits from CalmerenException directly, not from InvalidCommandStructureException, so a
    ''' handler for that type does not catch it.
    ''' </summary>
    Public Class InvalidCommandStructureCheckSumException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The checksum of the device's reply does not match.")
        End Sub
    End Class

    ''' <summary>
    ''' Also takes a message, like the command structure type above.
    ''' </summary>
    Public Class InvalidSettingException
        Inherits CalmerenException
        Public Sub New()
            MyBase.New("The device holds a setting that is not valid.")
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Class
