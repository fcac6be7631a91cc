Imports System.IO
Imports Bootloader
Imports Xunit

Public Class XMLToBootLoadersTests
    ''' <summary>
    ''' Builds one new-format chip element. Sizes and addresses are hex text (2000 loads as
    ''' &amp;H2000), while part number, blocksize and version positions load as decimal. Passing
    ''' withBlocksize False drops the blocksize tag so the chip is incomplete.
    ''' </summary>
    Private Shared Function ChipXml(partNumber As String, Optional withBlocksize As Boolean = True) As String
        Return "<chip><part_number>" & partNumber & "</part_number><name>Chip " & partNumber & "</name>" &
            "<firmware_size>2000</firmware_size><min_firmware_address>100</min_firmware_address><max_firmware_adress>1FFF</max_firmware_adress>" &
            "<eeprom_size>400</eeprom_size><min_ee_address>10</min_ee_address><max_ee_address>3FF</max_ee_address>" &
            "<hex_ver_block>127</hex_ver_block><hex_ver_index>2</hex_ver_index><ee_ver_block>1</ee_ver_block><ee_ver_index>4</ee_ver_index>" &
            If(withBlocksize, "<blocksize>64</blocksize>", "") & "<hex_ver_format>ASCII</hex_ver_format><ee_ver_format>binary</ee_ver_format></chip>"
    End Function

    ''' <summary>
    ''' GetTempFileName creates an empty uniquely named file, which the XML then overwrites.
    ''' </summary>
    Private Shared Function WriteTemp(xml As String) As String
        Dim file As String = Path.GetTempFileName()
        System.IO.File.WriteAllText(file, xml)
        Return file
    End Function

    ''' <summary>
    ''' All fifteen fields are compared as one object array, so the expected values must be listed
    ''' in the field order used here.
    ''' </summary>
    Private Shared Sub AssertFields(bl As BootLoaderInformation, ParamArray expected() As Object)
        Assert.Equal(expected, New Object() {bl.PartNumber, bl.ChipName, bl.FirmwareSize, bl.MinFWAddress, bl.MaxFWAddress, bl.EEPSize, bl.MinEEPAddress, bl.MaxEEPAddress,
            bl.Blocksize, bl.HexVersionBlock, bl.HexVersionIndex, bl.HexVersionFormat, bl.EEPROMVersionBlock, bl.EEPROMVersionIndex, bl.EEPROMVersionFormat})
    End Sub

    <Fact>
    Public Sub LoadsEveryChipOfAGoodFile()
        Dim loader As New XMLToBootLoaders(WriteTemp("<chips>" & ChipXml("1001") & ChipXml("1002") & "</chips>"))

        Assert.Null(loader.ExceptionsCaughtOnLoad)
        Assert.Equal(2, loader.BootLoaders.Count)
        ' Worked trace: firmware_size 2000 gives &H2000 (8192), min_firmware_address 100 gives
        ' &H100, and hex_ver_block 127 stays 127. "ASCII" in capitals still loads as
        ' VersionFormat.ascii.
        AssertFields(loader.BootLoaders(1002), 1002, "Chip 1002", &H2000, &H100, &H1FFF, &H400, &H10, &H3FF, 64, 127, 2, VersionFormat.ascii, 1, 4, VersionFormat.binary)
    End Sub

    <Fact>
    Public Sub AChipWithoutATagStopsTheLoadAndKeepsTheChipsBeforeIt()
        ' Loading stops at the second chip, which lacks blocksize. Chip 1001 read before it is
        ' kept, and 1003 after it is never added.
        Dim loader As New XMLToBootLoaders(WriteTemp("<chips>" & ChipXml("1001") & ChipXml("1002", False) & ChipXml("1003") & "</chips>"))

        Assert.NotNull(loader.ExceptionsCaughtOnLoad)
        Assert.Equal({1001}, loader.BootLoaders.Keys)
    End Sub

    <Fact>
    Public Sub ARepeatedPartNumberStopsTheLoad()
        ' The second 1001 is reported as an ArgumentException and ends the load, so only the first
        ' entry remains and 1003 is never read.
        Dim loader As New XMLToBootLoaders(WriteTemp("<chips>" & ChipXml("1001") & ChipXml("1001") & ChipXml("1003") & "</chips>"))

        Assert.IsType(Of ArgumentException)(loader.ExceptionsCaughtOnLoad)
        Assert.Equal({1001}, loader.BootLoaders.Keys)
    End Sub

    <Fact>
    Public Sub AFileThatIsNotXmlLeavesNoBootLoaders()
        ' Unlike a partial load, text that is not XML leaves BootLoaders as Nothing rather than an
        ' empty collection.
        Dim loader As New XMLToBootLoaders(WriteTemp("not xml"))

        Assert.NotNull(loader.ExceptionsCaughtOnLoad)
        Assert.Null(loader.BootLoaders)
    End Sub

    <Fact>
    Public Sub AnOldFormatFileConvertsToOneThatLoads()
        Dim newFile As String = Path.GetTempFileName()
        ' The old format uses other tag names (min_firmware, rf_block_num, blck_size) and has no
        ' version format tags.
        Dim oldFile As String = WriteTemp("<bootloaders><chip><part_number>140600</part_number><name>Old chip</name>" &
            "<firmware_size>3000</firmware_size><min_firmware>200</min_firmware><max_firmware>31FF</max_firmware>" &
            "<eeprom_size>800</eeprom_size><min_ee>20</min_ee><max_ee>81F</max_ee>" &
            "<rf_block_num>120</rf_block_num><rf_block_index>3</rf_block_index><ee_block_num>5</ee_block_num><ee_block_index>6</ee_block_index>" &
            "<blck_size>32</blck_size></chip></bootloaders>")
        Call New XMLToBootLoaders().OldFormatToNewFormat(oldFile, newFile)

        Dim loader As New XMLToBootLoaders(newFile)

        Assert.Null(loader.ExceptionsCaughtOnLoad)
        ' Trace: 3000 gives &H3000, rf_block_num 120 becomes HexVersionBlock, and ee_block_num 5
        ' becomes EEPROMVersionBlock. Both formats come out ascii because the old file names none.
        AssertFields(loader.BootLoaders(140600), 140600, "Old chip", &H3000, &H200, &H31FF, &H800, &H20, &H81F, 32, 120, 3, VersionFormat.ascii, 5, 6, VersionFormat.ascii)
    End Sub
End Class
