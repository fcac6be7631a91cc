Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml


<DataContract()> _
Public Class IntelHex16
    <DataMember()> Private memoryByteArray() As Byte = {}
    <DataMember()> Private iEepromSize As Integer = 0
    <DataMember()> Private bGenericDx80Eep As Boolean = False
    Private eClassException As Exception
    Private strFilename As String = ""
    ''' <summary>
    ''' This array will hold all the data read from the Intel Hex file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ByteArray() As Byte()
        Get
            Return memoryByteArray
        End Get
        Set(ByVal value As Byte())
            memoryByteArray = value
        End Set
    End Property
    ''' <summary>
    ''' If AN Exception is thrown during operation, the information is held in this property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ClassException() As Exception
        Get
            Return eClassException
        End Get
        Private Set(ByVal value As Exception)
            eClassException = value
        End Set
    End Property
    ''' <summary>
    ''' This property stores the name of the file to be used for serialization
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XmlFilename() As String
        Get
            Return strFilename
        End Get
        Set(ByVal value As String)
            strFilename = value
        End Set
    End Property
    Public Property EepromSize() As Integer
        Get
            Return iEepromSize
        End Get
        Set(ByVal value As Integer)
            iEepromSize = value
        End Set
    End Property
    Public Property GenericDx80Eep() As Boolean
        Get
            Return bGenericDx80Eep
        End Get
        Set(ByVal value As Boolean)
            bGenericDx80Eep = value
        End Set
    End Property
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Fundamental functionality controls the reading of the Intel Hex stream (file) used to program the PIC
    ''' </summary>
    ''' <param name="rIntelHexStream"></param>
    ''' <param name="blockSize"></param>
    ''' <param name="rStartAddress"></param>
    ''' <param name="rStopAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ParseIntelHexStream(ByRef rIntelHexStream As Stream, ByVal blockSize As Integer, Optional ByVal rStartAddress As UInt32 = 0, Optional ByVal rStopAddress As UInt32 = &HFFFFFFFFUI) As Boolean
        Dim bResults As Boolean
        Dim msByteStream As MemoryStream

        msByteStream = New MemoryStream()
        bResults = ParseIntoBytes(msByteStream, rIntelHexStream, blockSize, rStartAddress, rStopAddress)
        memoryByteArray = msByteStream.ToArray()
        msByteStream.Dispose()
        Return bResults
    End Function
    ''' <summary>
    ''' Fundamental functionality controls the reading of the Intel Hex stream (file) used to program the PIC
    ''' </summary>
    ''' <param name="rIntelHexPath"></param>
    ''' <param name="blockSize"></param>
    ''' <param name="rStartAddress"></param>
    ''' <param name="rStopAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ParseIntelHexStream(ByRef rIntelHexPath As String, ByVal blockSize As Integer, Optional ByVal rStartAddress As UInt32 = 0, Optional ByVal rStopAddress As UInt32 = &HFFFFFFFFUI) As Boolean
        Dim hexFile As New FileStream(rIntelHexPath, FileMode.Open, FileAccess.Read)
        strFilename = hexFile.Name
        Return ParseIntelHexStream(hexFile, blockSize, rStartAddress, rStopAddress)
    End Function
    ''' <summary>
    ''' This function is used by ParseIntelHexStream to fill the memory stream
    ''' </summary>
    ''' <param name="rByteStream"></param>
    ''' <param name="rIntelHexStream"></param>
    ''' <param name="blockSize"></param>
    ''' <param name="rStartAddress"></param>
    ''' <param name="rStopAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ParseIntoBytes(ByRef rByteStream As MemoryStream, ByVal rIntelHexStream As Stream, ByVal blockSize As Integer, Optional ByVal rStartAddress As UInt32 = 0, Optional ByVal rStopAddress As UInt32 = &HFFFFFFFFUI) As Boolean
        Dim bResults As Boolean
        Dim strReader As New StreamReader(rIntelHexStream)
        Dim strHexStream As String = strReader.ReadToEnd()
        Dim strHexRecords() As String = strHexStream.Split(":")
        Dim byCheckSum As Byte
        Dim byReceivedCheckSum As Byte
        Dim byLength As Byte
        Dim byRecordType As Byte
        Dim strHexRecord As String
        Dim strRecordDataAndAddress As String
        Dim strRecordData As String
        Dim uiMemoryAddress As UInt32
        Dim uiStartTargetAddress As UInt16
        Dim iPadInt As Integer
        Dim iByteCounter As Integer
        Try
            rByteStream.Flush()
            Dim LowerMemoryAddress As UInt32 = 0  'LowerMemoryAddress = the base address set by the extended address record
            For Each strHexRecord In strHexRecords
                'Ignore blank lines
                If strHexRecord = "" Then Continue For
                strHexRecord = strHexRecord.Trim()
                byRecordType = Convert.ToByte(strHexRecord.Substring(6, 2), 16)
                byLength = Convert.ToByte(strHexRecord.Substring(0, 2), 16)
                uiStartTargetAddress = Convert.ToUInt16(strHexRecord.Substring(2, 4), 16)
                strRecordData = strHexRecord.Substring(8, byLength * 2) '.. Two characters for each data byte
                uiMemoryAddress = CUInt(LowerMemoryAddress + uiStartTargetAddress) '.. Complete address = base address + record address

                Select Case byRecordType
                    Case 0
                        '.. Data record
                        iPadInt = uiStartTargetAddress + LowerMemoryAddress  'iPadInt is used to pad the MemoryStream buffer
                        Do While (rByteStream.Length < iPadInt)
                            '.. The current location in the Intel HEX file is greater than the length of the MemoryStream
                            rByteStream.WriteByte(0)
                        Loop
                        For iByteCounter = 0 To byLength - 1
                            '.. Each data byte is taken from two characters of the record data
                            rByteStream.WriteByte(Convert.ToByte(strRecordData(2 * iByteCounter) & strRecordData(2 * iByteCounter + 1), 16))
                        Next
                    Case 1
                        '.. End of file record
                        Do While ((rByteStream.Length Mod (blockSize * 2)) <> 0)
                            ' make sure that the total memory size consists of whole blocks.
                            rByteStream.WriteByte(0)
                        Loop
                        Exit For
                    Case 2
                        '.. Extended segment address record
                        LowerMemoryAddress = Convert.ToUInt16(strRecordData, 16) * 16
                    Case Else
                        '.. Other record types are ignored.
                End Select

                '.. Calculate the checksum record.  
                byReceivedCheckSum = Convert.ToByte(strHexRecord.Substring(strHexRecord.Length - 2, 2), 16)
                strRecordDataAndAddress = strHexRecord.Substring(0, strHexRecord.Length - 2)
                byCheckSum = CalculateRecordChecksum(strRecordDataAndAddress)
                If (byReceivedCheckSum <> byCheckSum) Then
                    bResults = False
                    Exit For
                End If
                bResults = True
            Next

            rByteStream.SetLength(rByteStream.Position)
            strReader.Close()
        Catch ex As Exception
            ClassException = ex
            bResults = False
        End Try
        Return bResults
    End Function

    Public Function BuildIntelHexStream(ByRef rHexFilename As String, Optional ByVal rStartAddress As UInt32 = 0, Optional ByVal rStopAddress As UInt32 = &HFFFFFFFFUI) As Boolean
        '.. Writes the memory array to the given file as Intel Hex records
        Return BuildFromByteArray(rHexFilename, rStartAddress, rStopAddress)
    End Function

    Private Function BuildFromByteArray(ByRef rHexFilename As String, Optional ByVal rStartAddress As UInt32 = 0, Optional ByVal rStopAddress As UInt32 = &HFFFFFFFFUI) As Boolean
        Dim uiRecordAddress As UInt32 = 0
        Dim uiBlockStart As UInt32 = 0
        Dim uiSegmentAddress As UInt32 = 0
        Dim HexRecord As String = ""
        Dim uiDataStart As UInt32 = 0
        Dim iMemoryArrayLength As Integer = 0
        iMemoryArrayLength = memoryByteArray.GetLength(0)
        Dim hexStream As StreamWriter
        Dim fileStream As FileStream
        Dim iCharacterCounter As Integer
        Dim iPartialByteCount As Integer
        Dim iPartialRecordCounter As Integer
        Try
            If (File.Exists(rHexFilename)) Then

                File.Delete(rHexFilename)
            End If
            If (File.Exists(rHexFilename)) Then
                fileStream = New FileStream(rHexFilename, FileMode.Open, FileAccess.Write)
                hexStream = New StreamWriter(fileStream)
                hexStream.BaseStream.Seek(0, SeekOrigin.End)
            Else
                fileStream = New FileStream(rHexFilename, FileMode.Create, FileAccess.Write)
                hexStream = New StreamWriter(fileStream)
                hexStream.BaseStream.Seek(0, SeekOrigin.Begin)
            End If
            If iMemoryArrayLength > 65536 Then
                '.. More than 64kb: the first segment starts at segment address 0000
                HexRecord = "020000020000"
                HexRecord = HexRecord & Hex(CalculateRecordChecksum(HexRecord)).PadLeft(2, "0")
                HexRecord = ":" & HexRecord
                hexStream.Write(HexRecord)
                hexStream.Write(Environment.NewLine)
                HexRecord = ""

                For uiDataStart = 0 To 65535 Step 16
                    If (uiDataStart + 15) <= (iMemoryArrayLength - 1) Then
                        For iCharacterCounter = uiDataStart To uiDataStart + 15
                            HexRecord = HexRecord & Hex(memoryByteArray.GetValue(iCharacterCounter)).PadLeft(2, "0")
                        Next
                        HexRecord = "10" & Hex(uiRecordAddress).PadLeft(4, "0") & "00" & HexRecord
                        HexRecord = HexRecord & Hex(CalculateRecordChecksum(HexRecord)).PadLeft(2, "0")
                        HexRecord = ":" & HexRecord
                        hexStream.Write(HexRecord)
                        hexStream.Write(Environment.NewLine)
                        HexRecord = ""
                        uiRecordAddress = uiRecordAddress + 16
                    End If
                Next

                For uiBlockStart = 65536 To iMemoryArrayLength - 1 Step 65536
                    '.. uiSegmentAddress = segment address of the next 64kb block
                    uiSegmentAddress = CUInt(uiRecordAddress / 16)
                    HexRecord = "02000002" & Hex(uiSegmentAddress).PadLeft(4, "0")
                    HexRecord = HexRecord & Hex(CalculateRecordChecksum(HexRecord)).PadLeft(2, "0")
                    HexRecord = ":" & HexRecord
                    hexStream.Write(HexRecord)
                    hexStream.Write(Environment.NewLine)
                    HexRecord = ""

                    If (uiDataStart + 65535) <= (iMemoryArrayLength - 1) Then
                        '.. The whole block lies within the memory array
                        For uiDataStart = uiBlockStart To uiBlockStart + 65535 Step 16
                            If (uiDataStart + 15) <= (iMemoryArrayLength - 1) Then
                                For iCharacterCounter = uiDataStart To uiDataStart + 15
                                    HexRecord = HexRecord & Hex(memoryByteArray.GetValue(iCharacterCounter)).PadLeft(2, "0")
                                Next
                                HexRecord = "10" & Right(Hex(uiRecordAddress), 4) & "00" & HexRecord
                                HexRecord = HexRecord & Hex(CalculateRecordChecksum(HexRecord)).PadLeft(2, "0")
                                HexRecord = ":" & HexRecord
                                hexStream.Write(HexRecord)
                                hexStream.Write(Environment.NewLine)
                                HexRecord = ""
                                uiRecordAddress = uiRecordAddress + 16
                            Else
                                iPartialByteCount = 0
                                For iPartialRecordCounter = uiDataStart To iMemoryArrayLength - 1
                                    HexRecord = HexRecord & Hex(memoryByteArray.GetValue(iPartialRecordCounter)).PadLeft(2, "0")
                                    iPartialByteCount = iPartialByteCount + 1
                                Next
                                HexRecord = Hex(iPartialByteCount).PadLeft(2, "0") & Right(Hex(uiRecordAddress), 4) & "00" & HexRecord
                                HexRecord = HexRecord & Hex(CalculateRecordChecksum(HexRecord)).PadLeft(2, "0")
                                HexRecord = ":" & HexRecord
                                hexStream.Write(HexRecord)
                                hexStream.Write(Environment.NewLine)
                                HexRecord = ""
                            End If
                        Next
                    Else
                        '.. The block ends with the memory array
                        For uiDataStart = uiBlockStart To iMemoryArrayLength - 1 Step 16
                            If (uiDataStart + 15) <= (iMemoryArrayLength - 1) Then
                                For iCharacterCounter = uiDataStart To uiDataStart + 15
                                    HexRecord = HexRecord & Hex(memoryByteArray.GetValue(iCharacterCounter)).PadLeft(2, "0")
                                Next
                                HexRecord = "10" & Right(Hex(uiRecordAddress), 4) & "00" & HexRecord
                                HexRecord = HexRecord & Hex(CalculateRecordChecksum(HexRecord)).PadLeft(2, "0")
                                HexRecord = ":" & HexRecord
                                hexStream.Write(HexRecord)
                                hexStream.Write(Environment.NewLine)
                                HexRecord = ""
                                uiRecordAddress = uiRecordAddress + 16
                            Else
                                iPartialByteCount = 0
                                For iPartialRecordCounter = uiDataStart To iMemoryArrayLength - 1
                                    HexRecord = HexRecord & Hex(memoryByteArray.GetValue(iPartialRecordCounter)).PadLeft(2, "0")
                                    iPartialByteCount = iPartialByteCount + 1
                                Next
                                HexRecord = Hex(iPartialByteCount).PadLeft(2, "0") & Right(Hex(uiRecordAddress), 4) & "00" & HexRecord
                                HexRecord = HexRecord & Hex(CalculateRecordChecksum(HexRecord)).PadLeft(2, "0")
                                HexRecord = ":" & HexRecord
                                hexStream.Write(HexRecord)
                                hexStream.Write(Environment.NewLine)
                                HexRecord = ""
                            End If
                        Next
                    End If
                Next
            Else
                '.. Up to 64kb: a single segment
                uiSegmentAddress = CUInt(uiRecordAddress / 16)
                HexRecord = "02000002" & Hex(uiSegmentAddress).PadLeft(4, "0")
                HexRecord = HexRecord & Hex(CalculateRecordChecksum(HexRecord)).PadLeft(2, "0")
                HexRecord = ":" & HexRecord
                hexStream.Write(HexRecord)
                hexStream.Write(Environment.NewLine)
                HexRecord = ""

                For uiDataStart = 0 To iMemoryArrayLength - 1 Step 16
                    If (uiDataStart + 15) <= (iMemoryArrayLength - 1) Then
                        For iCharacterCounter = uiDataStart To uiDataStart + 15
                            HexRecord = HexRecord & Hex(memoryByteArray.GetValue(iCharacterCounter)).PadLeft(2, "0")
                        Next
                        HexRecord = "10" & Hex(uiRecordAddress).PadLeft(4, "0") & "00" & HexRecord
                        HexRecord = HexRecord & Hex(CalculateRecordChecksum(HexRecord)).PadLeft(2, "0")
                        HexRecord = ":" & HexRecord
                        hexStream.Write(HexRecord)
                        hexStream.Write(Environment.NewLine)
                        HexRecord = ""
                        uiRecordAddress = uiRecordAddress + 16
                    Else
                        iPartialByteCount = 0
                        For iPartialRecordCounter = uiDataStart To iMemoryArrayLength - 1
                            HexRecord = HexRecord & Hex(memoryByteArray.GetValue(iPartialRecordCounter)).PadLeft(2, "0")
                            iPartialByteCount = iPartialByteCount + 1
                        Next
                        HexRecord = Hex(iPartialByteCount).PadLeft(2, "0") & Hex(uiRecordAddress).PadLeft(4, "0") & "00" & HexRecord
                        HexRecord = HexRecord & Hex(CalculateRecordChecksum(HexRecord)).PadLeft(2, "0")
                        HexRecord = ":" & HexRecord
                        hexStream.Write(HexRecord)
                        hexStream.Write(Environment.NewLine)
                        HexRecord = ""
                    End If
                Next
            End If
            ' End of file record
            HexRecord = ":00000001FF"
            hexStream.Write(HexRecord)
            HexRecord = ""
            hexStream.Close()
            hexStream.Dispose()
        Catch ex As Exception
            ClassException = ex
            Return (False)
        End Try

        Return (True)
    End Function
    ''' <summary>
    ''' Generates a fresh copy of the Binary file for easy Notepad reading
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function binaryFileGenerator() As Boolean
        Dim strBinFileName As String = ""

        Try
            strBinFileName = Left(strFilename, strFilename.Length - 4) & ".bin"
            My.Computer.FileSystem.WriteAllBytes(strBinFileName, memoryByteArray, False)

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
        Return True
    End Function

    Public Sub generateRandomArray(ByVal dRandomByteArraySize As Decimal)
        Dim writer As System.IO.BinaryWriter
        Dim reader As System.IO.BinaryReader


        ' Generate random data to write to the stream.
        Dim randomData() As Byte = New Byte(Convert.ToInt32(dRandomByteArraySize - 1)) {}
        Dim rng As New Random()
        rng.NextBytes(randomData)

        ' Write the data to a new memory stream.
        writer = New System.IO.BinaryWriter(New MemoryStream())
        Console.WriteLine("Writing the data.")
        writer.Write(randomData)


        ' Create the reader for the stream.
        reader = New System.IO.BinaryReader(writer.BaseStream)
        ' Set the stream position to the beginning of the stream.
        reader.BaseStream.Position = 0

        'Read and verify the data.
        Dim FromFileData() As Byte = reader.ReadBytes(randomData.Length)
        If FromFileData.Length <> randomData.Length Then
            Console.WriteLine("Error writing the data.")
            Return
        End If
        For count As Integer = 0 To Convert.ToInt32(dRandomByteArraySize - 1)
            If FromFileData(count) <> randomData(count) Then
                Console.WriteLine("Error writing the data.")
                Return
            End If
        Next

        Console.WriteLine("The data was written and verified.")

        memoryByteArray = randomData

    End Sub

    Private Function CalculateRecordChecksum(ByVal rRecord As String) As Byte
        Dim byDataWord As Byte
        Dim ChkSum As UInt16 = 0
        Dim TwosComplement As UInt16
        '.. Each byte is taken from two characters of the record
        For iByteCounter = 0 To rRecord.Length - 1
            byDataWord = Convert.ToByte(rRecord(iByteCounter) + rRecord(iByteCounter + 1), 16)
            ChkSum = ChkSum + byDataWord
            iByteCounter = iByteCounter + 1
        Next
        TwosComplement = ((&HFF - ChkSum) And &HFF) + 1
        Return (TwosComplement And &HFF)
    End Function
    ''' <summary>
    ''' This method will serialize all the IntelHexData and save it to XML file.
    ''' </summary>
    ''' <param name="rFilename">This is the name of the XML file to be created</param>
    ''' <remarks></remarks>
    Public Sub SerializeToXML(ByVal rFilename As String)
        Dim settings As New XmlWriterSettings()

        settings.Indent = True
        settings.NamespaceHandling = NamespaceHandling.OmitDuplicates
        Dim writer As XmlWriter = XmlWriter.Create(rFilename, settings)
        Dim xmlSerializer As New DataContractSerializer(GetType(IntelHex16))
        strFilename = rFilename
        xmlSerializer.WriteObject(writer, Me)
        writer.Close()

    End Sub
    ''' <summary>
    ''' This method will de-serialize the object back to IntelHexData stored in an XML file.
    ''' </summary>
    ''' <param name="rFilename">The name of the file used to store the IntelHexData serialized object.</param>
    ''' <returns>An instance of the IntelHexData class.</returns>
    ''' <remarks></remarks>
    Public Shared Function DeserializeFromXML(ByVal rFilename As String) As IntelHex16
        Dim reader As XmlReader = XmlReader.Create(rFilename)
        Dim ihFromFileInstance As IntelHex16 = Nothing

        Try
            Dim xmlDeserializer As New DataContractSerializer(GetType(IntelHex16))
            ihFromFileInstance = CType(xmlDeserializer.ReadObject(reader, True), IntelHex16)
            ihFromFileInstance.strFilename = rFilename
        Catch ex As SerializationException
            Throw New InvalidDataException
        Finally
            reader.Close()
        End Try

        Return ihFromFileInstance
    End Function


End Class
