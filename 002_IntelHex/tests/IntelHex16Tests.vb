Imports System.IO
Imports IntelHex
Imports Xunit

Public Class IntelHex16Tests
    ''' <summary>
    ''' A Guid name gives each test its own path, and nothing is created on disk until a test writes
    ''' to it.
    ''' </summary>
    Private Shared Function TempFile(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>
    ''' ParseIntelHexStream takes a path, so the text is written to a file first. The range 0 to
    ''' UInteger.MaxValue lets every record address through, and the new instance is returned ByRef
    ''' so callers can inspect ByteArray.
    ''' </summary>
    Private Shared Function Parse(hexText As String, blockSize As Integer, ByRef hex As IntelHex16) As Boolean
        Dim file As String = TempFile(".hex")
        System.IO.File.WriteAllText(file, hexText)
        hex = New IntelHex16()
        Return hex.ParseIntelHexStream(file, blockSize, 0UI, UInteger.MaxValue)
    End Function

    ''' <summary>
    ''' Byte i is (7i + i\256) And &amp;HFF, so the sequence shifts every 256 bytes instead of
    ''' repeating. For example, i=0 gives 0 but i=256 gives 1, so bytes landing at a wrong offset
    ''' would differ.
    ''' </summary>
    Private Shared Function Pattern(length As Integer) As Byte()
        Dim bytes(length - 1) As Byte
        For i As Integer = 0 To length - 1
            bytes(i) = CByte((i * 7 + i \ 256) And &HFF)
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' Parsing back with block size 1 keeps the lengths comparable with the source array.
    ''' </summary>
    Private Shared Function BuildAndParseBack(bytes As Byte()) As Byte()
        Dim hex As New IntelHex16()
        hex.ByteArray = bytes
        Dim file As String = TempFile(".hex")
        Assert.True(hex.BuildIntelHexStream(file, 0UI, UInteger.MaxValue))
        Dim back As IntelHex16 = Nothing
        Assert.True(Parse(System.IO.File.ReadAllText(file), 1, back))
        Return back.ByteArray
    End Function

    <Fact>
    Public Sub ParsesDataRecords()
        Dim hex As IntelHex16 = Nothing
        ' Each checksum is the two's complement of the byte sum. For the first record,
        ' 04+00+00+00+01+02+03+04 = &H0E gives F2; for the second, 02+00+04+00+05+06 = &H11 gives
        ' EF. Type 01 ends the file.
        Assert.True(Parse(":0400000001020304F2" & vbCrLf & ":020004000506EF" & vbCrLf & ":00000001FF", 1, hex))
        Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6}, hex.ByteArray)
    End Sub

    <Fact>
    Public Sub ABadChecksumFailsTheParse()
        Dim hex As IntelHex16 = Nothing
        ' With F3 the sum including the checksum is 1 instead of 0, so Parse returns False.
        Assert.False(Parse(":0400000001020304F3" & vbCrLf & ":00000001FF", 1, hex))
    End Sub

    <Fact>
    Public Sub AnExtendedSegmentAddressMovesTheFollowingData()
        Dim hex As IntelHex16 = Nothing
        ' The type 02 record sets segment 0001, giving a base of 1×16 = 16. The two bytes at
        ' offset 0000 land at 16 and 17, and the 16 bytes before them stay zero.
        Assert.True(Parse(":020000020001FB" & vbCrLf & ":02000000AABB99" & vbCrLf & ":00000001FF", 1, hex))
        Assert.Equal(18, hex.ByteArray.Length)
        Assert.Equal(New Byte() {&HAA, &HBB}, hex.ByteArray.Skip(16).ToArray())
        Assert.True(hex.ByteArray.Take(16).All(Function(b) b = 0))
    End Sub

    <Fact>
    Public Sub TheEndRecordPadsToWholeBlocks()
        Dim hex As IntelHex16 = Nothing
        ' With block size 8, the four data bytes come out as a 16-byte array, zero-filled after
        ' the data.
        Assert.True(Parse(":0400000001020304F2" & vbCrLf & ":00000001FF", 8, hex))
        Assert.Equal(16, hex.ByteArray.Length)
        Assert.Equal(New Byte() {1, 2, 3, 4, 0}, hex.ByteArray.Take(5).ToArray())
    End Sub

    <Fact>
    Public Sub ABuiltHexParsesBackToTheSameBytes()
        Dim bytes As Byte() = Pattern(100)
        Assert.Equal(bytes, BuildAndParseBack(bytes))
    End Sub

    <Fact>
    Public Sub BuildingBeforeAnyParseReportsAFailure()
        ' A fresh IntelHex16 has no ByteArray, and the build returns False.
        Assert.False(New IntelHex16().BuildIntelHexStream(TempFile(".hex"), 0UI, UInteger.MaxValue))
    End Sub

    <Fact>
    Public Sub AnImageOver64KBuildsWithSegmentsAndParsesBack()
        ' 131112 bytes exceed the 65536 a 16-bit record address reaches, so the build needs
        ' segment records. Parsing back checks that each byte returns to its place.
        Dim bytes As Byte() = Pattern(65536 * 2 + 40)
        Assert.Equal(bytes, BuildAndParseBack(bytes))
    End Sub

    <Fact>
    Public Sub SerializesToXmlAndBack()
        Dim hex As New IntelHex16()
        hex.ByteArray = Pattern(50)
        hex.EepromSize = 1024
        Dim file As String = TempFile(".xml")
        hex.SerializeToXML(file)

        ' The returned instance carries ByteArray, EepromSize and, as XmlFilename, the path it was
        ' read from.
        Dim back As IntelHex16 = IntelHex16.DeserializeFromXML(file)

        Assert.Equal(hex.ByteArray, back.ByteArray)
        Assert.Equal(1024, back.EepromSize)
        Assert.Equal(file, back.XmlFilename)
    End Sub

    <Fact>
    Public Sub DeserializingAnotherXmlThrowsInvalidData()
        Dim file As String = TempFile(".xml")
        System.IO.File.WriteAllText(file, "<other/>")
        ' An XML document of another shape raises InvalidDataException rather than returning an
        ' empty instance.
        Assert.Throws(Of InvalidDataException)(Function() IntelHex16.DeserializeFromXML(file))
    End Sub

    <Fact>
    Public Sub CreatesARandomArrayOfTheGivenSize()
        Dim hex As New IntelHex16()
        ' The size is passed as a Decimal literal and gives exactly 300 bytes.
        hex.generateRandomArray(300D)
        Assert.Equal(300, hex.ByteArray.Length)
    End Sub

    <Fact>
    Public Sub WritesTheBinaryFileBesideTheParsedHex()
        Dim hexFile As String = TempFile(".hex")
        System.IO.File.WriteAllText(hexFile, ":0400000001020304F2" & vbCrLf & ":00000001FF")
        Dim hex As New IntelHex16()
        Assert.True(hex.ParseIntelHexStream(hexFile, 2, 0UI, UInteger.MaxValue))

        ' No path is passed here: the .bin file is written beside the hex file from the earlier
        ' parse, with its extension changed to .bin.
        Assert.True(hex.binaryFileGenerator())

        Assert.Equal(New Byte() {1, 2, 3, 4}, System.IO.File.ReadAllBytes(Path.ChangeExtension(hexFile, ".bin")))
    End Sub
End Class
