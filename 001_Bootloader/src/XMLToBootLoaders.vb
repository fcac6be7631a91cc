' Reads a chip-description XML file into a dictionary of BootLoaderInformation keyed by part
' number, and converts an older chip file layout into the layout that reader expects. The
' constructor does the reading: each child of the root element is one chip, and each setting is
' the text of the first descendant element with a fixed tag name, parsed as decimal, hexadecimal
' or a VersionFormat name. OldFormatToNewFormat does not use the constructor's state. It renames
' the old tags to those same fixed names and writes a new file, which a later constructor call can
' read. Load failures are kept in a property rather than thrown.
Imports System.Xml.Linq
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports System.Linq

Public Class XMLToBootLoaders

    ''' <summary>
    ''' Tag names of the setting elements under each chip. Both the reader and the converter use
    ''' them, so renaming one changes both the file written and the file expected. The spelling of
    ''' max_firmware_adress must match the files exactly.
    ''' </summary>
    Private ReadOnly partnumber As String = "part_number"
    Private ReadOnly chipname As String = "name"
    Private ReadOnly firmwaresz As String = "firmware_size"
    Private ReadOnly minfwaddress As String = "min_firmware_address"
    Private ReadOnly maxfwaddress As String = "max_firmware_adress"
    Private ReadOnly eepsize As String = "eeprom_size"
    Private ReadOnly min_eeaddr As String = "min_ee_address"
    Private ReadOnly max_eeaddr As String = "max_ee_address"
    Private ReadOnly blocksize As String = "blocksize"
    Private ReadOnly hex_ver_block As String = "hex_ver_block"
    Private ReadOnly hex_ver_index As String = "hex_ver_index"
    Private ReadOnly hex_ver_format As String = "hex_ver_format"
    Private ReadOnly ee_ver_block As String = "ee_ver_block"
    Private ReadOnly ee_ver_index As String = "ee_ver_index"
    Private ReadOnly ee_ver_format As String = "ee_ver_format"

    ''' <summary>
    ''' Stays Nothing when no filename is given or when XDocument.Load fails. Otherwise it is
    ''' created before the loop, so after a mid-loop failure it holds the chips read before the
    ''' failing one.
    ''' </summary>
    Private _BootLoaders As Dictionary(Of Integer, BootLoaderInformation)

    ''' <summary>
    ''' Holds the exception that stopped the constructor, or Nothing if loading finished or never
    ''' started; callers must check it, since the constructor does not rethrow.
    ''' </summary>
    Private _Exception As Exception
    Public ReadOnly Property BootLoaders() As Dictionary(Of Integer, BootLoaderInformation)
        Get
            Return _BootLoaders
        End Get
    End Property

    Public ReadOnly Property ExceptionsCaughtOnLoad() As Exception
        Get
            Return _Exception
        End Get
    End Property

    ''' <summary>
    ''' An empty filename skips loading entirely, leaving both properties Nothing.
    ''' </summary>
    Public Sub New(Optional ByVal filename As String = "")
        If filename <> "" Then
            Dim xmlDoc As XDocument
            Try
                xmlDoc = XDocument.Load(filename)
                _BootLoaders = New Dictionary(Of Integer, BootLoaderInformation)
                ' HexNumber accepts bare hex digits with optional surrounding whitespace, not a 0x
                ' prefix: "1F000" parses to 126976, while "0x1F000" throws and ends the load.
                Dim numstyles As NumberStyles = NumberStyles.HexNumber

                ' xmlDoc.Elements yields the root element and the second Elements yields its
                ' children, so each direct child of the root is taken as one chip whatever its tag
                ' name.
                For Each element As XElement In xmlDoc.Elements.Elements
                    Dim bl As New BootLoaderInformation

                    ' Each lookup searches all descendants of the chip element, not only direct
                    ' children, and takes the first match; the comparison is against a name with
                    ' no namespace. A missing tag makes ToList()(0) throw
                    ' ArgumentOutOfRangeException, which aborts the whole load at that chip.
                    bl.ChipName = Convert.ToString((From attr As XElement In element.Descendants()
                                                    Where attr.Name = chipname).[Select](Function(attr) attr.Value).ToList()(0))


                    ' These fields are parsed as decimal by Convert.ToInt32, so "40" is forty,
                    ' whereas the size and address fields further down are read as hexadecimal.
                    bl.Blocksize = Convert.ToInt32((From attr As XElement In element.Descendants()
                                 Where attr.Name = blocksize).[Select](Function(attr) attr.Value).ToList()(0))

                    bl.EEPROMVersionIndex = Convert.ToInt32((From attr As XElement In element.Descendants()
                                 Where attr.Name = ee_ver_index).[Select](Function(attr) attr.Value).ToList()(0))

                    bl.EEPROMVersionBlock = Convert.ToInt32((From attr As XElement In element.Descendants()
                                 Where attr.Name = ee_ver_block).[Select](Function(attr) attr.Value).ToList()(0))

                    bl.HexVersionIndex = Convert.ToInt32((From attr As XElement In element.Descendants()
                                 Where attr.Name = hex_ver_index).[Select](Function(attr) attr.Value).ToList()(0))

                    bl.HexVersionBlock = Convert.ToInt32((From attr As XElement In element.Descendants()
                                 Where attr.Name = hex_ver_block).[Select](Function(attr) attr.Value).ToList()(0))

                    bl.PartNumber = Convert.ToInt32((From attr As XElement In element.Descendants()
                                    Where attr.Name = partnumber).[Select](Function(attr) attr.Value).ToList()(0))

                    ' Parsing ignores case, so "ascii" and "ASCII" both give VersionFormat.ascii;
                    ' a name not in VersionFormat throws and ends the load.
                    bl.HexVersionFormat = [Enum].Parse(GetType(VersionFormat), Convert.ToString((From attr As XElement In element.Descendants()
                        Where attr.Name = hex_ver_format).[Select](Function(attr) attr.Value).ToList()(0)), True)

                    bl.EEPROMVersionFormat = [Enum].Parse(GetType(VersionFormat), Convert.ToString((From attr As XElement In element.Descendants()
                            Where attr.Name = ee_ver_format).[Select](Function(attr) attr.Value).ToList()(0)), True)

                    ' Sizes and address bounds are hexadecimal: an eeprom_size of "400" becomes
                    ' 1024.
                    bl.EEPSize = Int32.Parse((From attr As XElement In element.Descendants()
                            Where attr.Name = eepsize).[Select](Function(attr) attr.Value).ToList()(0).ToString(), numstyles)

                    bl.MaxEEPAddress = Int32.Parse((From attr As XElement In element.Descendants()
                        Where attr.Name = max_eeaddr).[Select](Function(attr) attr.Value).ToList()(0).ToString(), numstyles)

                    bl.MaxFWAddress = Int32.Parse((From attr As XElement In element.Descendants()
                        Where attr.Name = maxfwaddress).[Select](Function(attr) attr.Value).ToList()(0).ToString(), numstyles)

                    bl.MinEEPAddress = Int32.Parse((From attr As XElement In element.Descendants()
                        Where attr.Name = min_eeaddr).[Select](Function(attr) attr.Value).ToList()(0).ToString(), numstyles)

                    bl.MinFWAddress = Int32.Parse((From attr As XElement In element.Descendants()
                        Where attr.Name = minfwaddress).[Select](Function(attr) attr.Value).ToList()(0).ToString(), numstyles)

                    bl.FirmwareSize = Int32.Parse((From attr As XElement In element.Descendants()
                        Where attr.Name = firmwaresz).[Select](Function(attr) attr.Value).ToList()(0).ToString(), numstyles)

                    ' Part number is the key, so a second chip with the same part number makes Add
                    ' throw ArgumentException. Chips before it remain in BootLoaders, and no chips
                    ' after it are read.
                    _BootLoaders.Add(bl.PartNumber, bl)
                Next

            Catch ex As Exception
                ' Any failure lands here instead of propagating, whether it is a missing or
                ' unreadable file, a missing tag or a bad number.
                _Exception = ex
            End Try


        End If
    End Sub


    ''' <summary>
    ''' Does not touch BootLoaders or ExceptionsCaughtOnLoad, and unlike the constructor it lets any
    ''' load or save exception propagate to the caller.
    ''' </summary>
    Public Sub OldFormatToNewFormat(oldfile As String, newfile As String)
        ' The empty namespace gives tags with no namespace, which is what the constructor's
        ' plain-string name comparisons match.
        Dim nm As XNamespace = XNamespace.Get("")
        Dim xmlDoc As XDocument
        Dim elroot As XElement
        Dim elchip As XElement
        Dim elvalue As XElement
        Dim chipsTag As XName
        Dim chipTag As XName

        chipsTag = nm.GetName("chips")
        chipTag = nm.GetName("chip")

        xmlDoc = XDocument.Load(oldfile)


        ' elroot holds the "chips" root; elchip is made anew below for each chip.
        elroot = New XElement(chipsTag)

        ' Placed before the root element in the saved file, it describes each field's meaning and
        ' number base for anyone editing the file by hand.
        Dim co As XComment = New XComment("    part_number Decimal PN of chip " & vbLf &
                "                    name  String maker & name of chip" & vbLf &
                "                    firmware_size Hexadecimal representation of the TOTAL SIZE of addressable firmware space" & vbLf &
                "                    min_firmware_address Hexadecimal representation of the MINIMUM FIRMWARE address " & vbLf &
                "                    max_firmware_adress Hexadecimal representation of the MAXIMUM FIRMWARE address" & vbLf &
                "                    eeprom_size  Hexadecimal representation of the TOTAL SIZE of addressable eeprom space" & vbLf &
                "                    min_ee_address  Hexadecimal representation of the MINIMUM EEPROM address" & vbLf &
                "                    max_ee_address  Hexadecimal representation of the MAXIMUM EEPROM address" & vbLf &
                "                    blocksize Decimal Block Size used to read & write (not total MSG length, total PAYLOAD length" & vbLf &
                "                    hex_ver_num Which page of memory the Main Flash Version Number is in" & vbLf &
                "                    hex_ver_index Which index in the page the Main Flash Version Number is in" & vbLf &
                "                    hex_ver_format Whether the version information is stored as ascii bytes or straight binary values. " & vbLf &
                "                    ee_ver_num Which page of memory the EE Version Number is in" & vbLf &
                "                    ee_ver_index Which index in the page the EE Version Number is in" & vbLf &
                "                    ee_ver_format  Whether the version information is stored as ascii bytes or straight binary values.            " & vbLf &
                "         ")

        For Each element As XElement In xmlDoc.Elements.Elements

            ' Output chip order follows input order, and every chip gets all fifteen setting
            ' elements even when the old file lacks some.
            elchip = New XElement(chipTag)


            elvalue = New XElement(partnumber)
            ' Adding the query result inserts each matching value as text. No match leaves the
            ' element empty, which the constructor will later fail to parse, and several matches
            ' are joined into one string.
            elvalue.Add((From attr As XElement In element.Descendants()
                        Where attr.Name = "part_number").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            elvalue = New XElement(chipname)
            elvalue.Add((From attr As XElement In element.Descendants()
                        Where attr.Name = "name").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            elvalue = New XElement(firmwaresz)
            elvalue.Add((From attr As XElement In element.Descendants()
                        Where attr.Name = "firmware_size").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            ' Old and new tag names differ from here on, for example min_firmware becomes
            ' min_firmware_address and min_ee becomes min_ee_address. Values are copied as text
            ' unchanged, so their number base carries over as it was.
            elvalue = New XElement(minfwaddress)
            elvalue.Add((From attr As XElement In element.Descendants()
                        Where attr.Name = "min_firmware").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            elvalue = New XElement(maxfwaddress)
            elvalue.Add((From attr As XElement In element.Descendants()
                        Where attr.Name = "max_firmware").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            elvalue = New XElement(eepsize)
            elvalue.Add((From attr As XElement In element.Descendants()
                        Where attr.Name = "eeprom_size").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            elvalue = New XElement(min_eeaddr)
            elvalue.Add((From attr As XElement In element.Descendants()
                       Where attr.Name = "min_ee").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            elvalue = New XElement(max_eeaddr)
            elvalue.Add((From attr As XElement In element.Descendants()
                       Where attr.Name = "max_ee").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            ' The old rf_block_num and rf_block_index map to the hex_ver tags, and ee_block_num
            ' and ee_block_index below map to the ee_ver tags.
            elvalue = New XElement(hex_ver_block)
            elvalue.Add((From attr As XElement In element.Descendants()
                       Where attr.Name = "rf_block_num").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            elvalue = New XElement(hex_ver_index)
            elvalue.Add((From attr As XElement In element.Descendants()
                       Where attr.Name = "rf_block_index").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            elvalue = New XElement(ee_ver_block)
            elvalue.Add((From attr As XElement In element.Descendants()
                        Where attr.Name = "ee_block_num").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            elvalue = New XElement(ee_ver_index)
            elvalue.Add((From attr As XElement In element.Descendants()
                        Where attr.Name = "ee_block_index").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            ' The old blck_size tag feeds blocksize, which the constructor reads as decimal.
            elvalue = New XElement(blocksize)
            elvalue.Add((From attr As XElement In element.Descendants()
                        Where attr.Name = "blck_size").[Select](Function(attr) attr.Value))
            elchip.Add(elvalue)

            ' The old layout has no format fields, so both are written as ascii. The enum value is
            ' stored as its name, which the constructor's case-insensitive Enum.Parse reads back.
            elvalue = New XElement(hex_ver_format)
            elvalue.Add(VersionFormat.ascii)
            elchip.Add(elvalue)

            elvalue = New XElement(ee_ver_format)
            elvalue.Add(VersionFormat.ascii)
            elchip.Add(elvalue)

            elroot.Add(elchip)


        Next
        ' A fresh document replaces the loaded one, so the output holds only the comment and the
        ' new root; Save overwrites newfile if it already exists.
        xmlDoc = New XDocument
        xmlDoc.Add(co)
        xmlDoc.Add(elroot)
        xmlDoc.Save(newfile)
    End Sub

End Class
