Imports System.IO
Imports Bootloader
Imports Xunit

Public Class XMLToBootLoadersTests
    Private ReadOnly here As String = AppDomain.CurrentDomain.BaseDirectory

    Private Shared Function ChipXml(partNumber As String, Optional withBlocksize As Boolean = True) As String
        Return "<chip><part_number>" & partNumber & "</part_number><name>Chip " & partNumber & "</name>" &
            "<firmware_size>2000</firmware_size><min_firmware_address>100</min_firmware_address><max_firmware_adress>1FFF</max_firmware_adress>" &
            "<eeprom_size>400</eeprom_size><min_ee_address>0</min_ee_address><max_ee_address>3FF</max_ee_address>" &
            "<hex_ver_block>127</hex_ver_block><hex_ver_index>2</hex_ver_index><ee_ver_block>1</ee_ver_block><ee_ver_index>4</ee_ver_index>" &
            If(withBlocksize, "<blocksize>64</blocksize>", "") & "<hex_ver_format>ASCII</hex_ver_format><ee_ver_format>binary</ee_ver_format></chip>"
    End Function

    Private Shared Function WriteTemp(xml As String) As String
        Dim file As String = Path.GetTempFileName()
        System.IO.File.WriteAllText(file, xml)
        Return file
    End Function

    <Fact>
    Public Sub LoadsEveryChipOfAGoodFile()
        Dim loader As New XMLToBootLoaders(WriteTemp("<chips>" & ChipXml("1001") & ChipXml("1002") & "</chips>"))

        Assert.Null(loader.ExceptionsCaughtOnLoad)
        Assert.Equal(2, loader.BootLoaders.Count)
        Dim bl As BootLoaderInformation = loader.BootLoaders(1002)
        Assert.Equal("Chip 1002", bl.ChipName)
        Assert.Equal(&H2000, bl.FirmwareSize)
        Assert.Equal(&H100, bl.MinFWAddress)
        Assert.Equal(&H1FFF, bl.MaxFWAddress)
        Assert.Equal(&H400, bl.EEPSize)
        Assert.Equal(&H3FF, bl.MaxEEPAddress)
        Assert.Equal(64, bl.Blocksize)
        Assert.Equal(127, bl.HexVersionBlock)
        Assert.Equal(2, bl.HexVersionIndex)
        Assert.Equal(VersionFormat.ascii, bl.HexVersionFormat)
        Assert.Equal(1, bl.EEPROMVersionBlock)
        Assert.Equal(4, bl.EEPROMVersionIndex)
        Assert.Equal(VersionFormat.binary, bl.EEPROMVersionFormat)
    End Sub

    <Fact>
    Public Sub ShippedChipFileLoads()
        Dim loader As New XMLToBootLoaders(Path.Combine(here, "chips.xml"))

        Assert.Null(loader.ExceptionsCaughtOnLoad)
        Assert.True(loader.BootLoaders.Count > 0)
    End Sub

    <Fact>
    Public Sub AChipWithoutATagStopsTheLoadAndKeepsTheChipsBeforeIt()
        Dim loader As New XMLToBootLoaders(WriteTemp("<chips>" & ChipXml("1001") & ChipXml("1002", False) & ChipXml("1003") & "</chips>"))

        Assert.NotNull(loader.ExceptionsCaughtOnLoad)
        Assert.Equal({1001}, loader.BootLoaders.Keys)
    End Sub

    <Fact>
    Public Sub ARepeatedPartNumberStopsTheLoad()
        Dim loader As New XMLToBootLoaders(WriteTemp("<chips>" & ChipXml("1001") & ChipXml("1001") & ChipXml("1003") & "</chips>"))

        Assert.IsType(Of ArgumentException)(loader.ExceptionsCaughtOnLoad)
        Assert.Equal({1001}, loader.BootLoaders.Keys)
    End Sub

    <Fact>
    Public Sub AFileThatIsNotXmlLeavesNoBootLoaders()
        Dim loader As New XMLToBootLoaders(WriteTemp("not xml"))

        Assert.NotNull(loader.ExceptionsCaughtOnLoad)
        Assert.Null(loader.BootLoaders)
    End Sub

    <Fact>
    Public Sub AnOldFormatFileConvertsToOneThatLoads()
        Dim newFile As String = Path.GetTempFileName()
        Call New XMLToBootLoaders().OldFormatToNewFormat(Path.Combine(here, "old_chips.xml"), newFile)

        Dim loader As New XMLToBootLoaders(newFile)

        Assert.Null(loader.ExceptionsCaughtOnLoad)
        Dim bl As BootLoaderInformation = loader.BootLoaders(140512)
        Assert.Equal(&H1FFF, bl.MaxFWAddress)
        Assert.Equal(&H3FF, bl.MaxEEPAddress)
        Assert.Equal(64, bl.Blocksize)
        Assert.Equal(127, bl.HexVersionBlock)
        Assert.Equal(VersionFormat.ascii, bl.EEPROMVersionFormat)
    End Sub
End Class
