Imports System.IO
Imports Bootloader

''' <summary>
''' Loads the chip file shipped with the library, converts an old-format chip file to the new
''' format, loads the result and prints what each file holds.
''' </summary>
Module Program
    ''' <summary>
    ''' The first argument replaces the chip file path and the second replaces the old-format file
    ''' path. Both default to files beside the executable, while the converted output always goes to
    ''' the temp folder.
    ''' </summary>
    Sub Main(args As String())
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim chipFile As String = If(args.Length > 0, args(0), Path.Combine(here, "chips.xml"))
        Dim oldFile As String = If(args.Length > 1, args(1), Path.Combine(here, "old_chips.xml"))
        Dim newFile As String = Path.Combine(Path.GetTempPath(), "converted_chips.xml")

        ' Building an XMLToBootLoaders with a path loads that file at once, and Print reads the
        ' result from BootLoaders and ExceptionsCaughtOnLoad.
        Print(chipFile, New XMLToBootLoaders(chipFile))

        Call New XMLToBootLoaders().OldFormatToNewFormat(oldFile, newFile)
        Console.WriteLine("Converted " & oldFile & " to " & newFile)
        Print(newFile, New XMLToBootLoaders(newFile))
    End Sub

    Private Sub Print(file As String, loader As XMLToBootLoaders)
        Console.WriteLine(file & ":")
        ' BootLoaders stays Nothing when the file cannot be read as XML, so it is checked first. A
        ' load that stops partway leaves both chips and an exception, so both are printed.
        If loader.BootLoaders IsNot Nothing Then
            For Each bl As BootLoaderInformation In loader.BootLoaders.Values
                ' Addresses print in hex through {n:X}, while sizes, block size and version
                ' positions print in decimal.
                Console.WriteLine(String.Format("  {0} {1}: firmware {2:X}-{3:X} ({4} bytes), EEPROM {5:X}-{6:X} ({7} bytes), block {8}, versions at hex {9}/{10} {11}, EEPROM {12}/{13} {14}",
                    bl.PartNumber, bl.ChipName, bl.MinFWAddress, bl.MaxFWAddress, bl.FirmwareSize, bl.MinEEPAddress, bl.MaxEEPAddress, bl.EEPSize,
                    bl.Blocksize, bl.HexVersionBlock, bl.HexVersionIndex, bl.HexVersionFormat, bl.EEPROMVersionBlock, bl.EEPROMVersionIndex, bl.EEPROMVersionFormat))
            Next
        End If
        If loader.ExceptionsCaughtOnLoad IsNot Nothing Then
            Console.WriteLine("  load stopped: " & loader.ExceptionsCaughtOnLoad.Message)
        End If
    End Sub
End Module
