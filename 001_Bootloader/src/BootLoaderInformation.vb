''' <summary>
''' How a version number is stored in a memory block: as ascii bytes or as straight binary values.
''' </summary>
Public Enum VersionFormat
    ascii
    binary
End Enum

''' <summary>
''' The bootloader description of one chip, as read from a chip file by XMLToBootLoaders.
''' </summary>
Public Class BootLoaderInformation
    Public PartNumber As Integer
    Public ChipName As String
    Public FirmwareSize As Integer
    Public MinFWAddress As Integer
    Public MaxFWAddress As Integer
    Public EEPSize As Integer
    Public MinEEPAddress As Integer
    Public MaxEEPAddress As Integer
    Public Blocksize As Integer
    Public HexVersionBlock As Integer
    Public HexVersionIndex As Integer
    Public HexVersionFormat As VersionFormat
    Public EEPROMVersionBlock As Integer
    Public EEPROMVersionIndex As Integer
    Public EEPROMVersionFormat As VersionFormat
End Class
