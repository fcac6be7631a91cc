' Drives one IntelHex16 object from a Windows form. A hex or eep file chosen by the user is
' streamed into it. The object can then be written as XML or as a hex file in the temp folder
' under application data, reloaded from XML, filled with random bytes, or asked to build a binary
' file. The open dialogs and both name boxes all write the same XmlFilename, and its file-name
' part names every output. The form's Load handler creates the temp folder before any handler
' writes there.
Option Explicit On

Imports System.IO

Public Class SanboxApp
    ''' <summary>
    ''' Every handler works on this instance, and loading XML replaces it with the deserialized
    ''' object.
    ''' </summary>
    Private objIntelHex As New IntelHex16
    ''' <summary>
    ''' Decimal matches NumericUpDown.Value; it stays 0 until the size control changes.
    ''' </summary>
    Private randomArraySize As Decimal = 0

    Public Property randomByteArraySize As Decimal
        Get
            Return randomArraySize
        End Get
        Set(ByVal value As Decimal)
            randomArraySize = value
        End Set
    End Property

#Region " Obsolete Methods"
    ''' <summary>
    ''' Shared, so Load can build the folder without instance state; the path is the roaming
    ''' application data folder with a fixed subpath appended.
    ''' </summary>
    Public Shared ReadOnly Property LocalTempFolder() As String
        Get
            Return Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\Pelvelin\VersaTester\Temp"
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the file-name part of XmlFilename, so "C:\fw\app" gives "&lt;temp
    ''' folder&gt;\app"; callers append the extension.
    ''' </summary>
    Public ReadOnly Property LocalTempPath() As String
        Get
            Return Path.Combine(LocalTempFolder, Path.GetFileName(objIntelHex.XmlFilename))
        End Get
    End Property
#End Region

    ''' <summary>
    ''' DirectoryInfo.Create also makes any missing parent folders.
    ''' </summary>
    Private Sub SanboxApp_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Test the directory existence before we go into the extraction process.
        Dim dirInfo As New DirectoryInfo(LocalTempFolder)
        If Not dirInfo.Exists Then
            dirInfo.Create()
        End If
    End Sub

    Private Sub btnParseHexFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnParseHexFile.Click
        Dim openFileDialog1 As New OpenFileDialog
        Dim objFileStream As System.IO.FileStream = Nothing

        openFileDialog1.Filter = "HEX Files|*.hex; *.eep"
        openFileDialog1.Title = "Select a HEX File"
        openFileDialog1.InitialDirectory = "C:\Software\Zentadex\IntelHex\IntelHex\IntelHexParserTest\Test Hex Files"

        'Show the FileOpen dialog.
        If openFileDialog1.ShowDialog() = DialogResult.OK Then
            ' Stores the picked path so later XML and hex output take their names from it.
            objIntelHex.XmlFilename = openFileDialog1.FileName.ToString()

            objFileStream = CType(openFileDialog1.OpenFile, System.IO.FileStream)
            objIntelHex.ParseIntelHexStream(objFileStream, 256, 0UI, UInteger.MaxValue)
        End If
    End Sub

    Private Sub btnSerializeToXml_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSerializeToXml.Click

        If tbNameOfXmlFile.Text = "" Then
            ' Removes the file's extension, e.g. "C:\fw\app.hex" becomes "C:\fw\app", so ".xml"
            ' can be added below; a name without one stays, so a second click gives the same name.
            ' A typed name is used as it is.
            objIntelHex.XmlFilename = Path.ChangeExtension(objIntelHex.XmlFilename, Nothing)
        End If

        ' Because LocalTempPath drops the directory, the XML always lands in the temp folder.
        objIntelHex.SerializeToXML(LocalTempPath + ".xml")
    End Sub

    ''' <summary>
    ''' Each keystroke overwrites XmlFilename, replacing any path chosen earlier.
    ''' </summary>
    Private Sub tbNameOfXmlFile_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbNameOfXmlFile.TextChanged
        objIntelHex.XmlFilename = tbNameOfXmlFile.Text
    End Sub

    Private Sub btnDeserializeFromXml_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeserializeFromXml.Click
        Dim openFileDialog1 As New OpenFileDialog

        openFileDialog1.Filter = "XML Files|*.xml"
        openFileDialog1.Title = "Select an XML File"
        openFileDialog1.InitialDirectory = LocalTempFolder

        'Show the FileOpen dialog.
        If openFileDialog1.ShowDialog() = DialogResult.OK Then
            objIntelHex.XmlFilename = openFileDialog1.FileName.ToString()
            ' The path is set on the old object just before that object is swapped for the one
            ' DeserializeFromXML returns.
            objIntelHex = IntelHex16.DeserializeFromXML(objIntelHex.XmlFilename)
        End If
    End Sub

    Private Sub tbNameOfHexFile_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbNameOfHexFile.TextChanged
        ' Writes the same XmlFilename as the XML box, so whichever box was edited last names both
        ' outputs.
        objIntelHex.XmlFilename = tbNameOfHexFile.Text
    End Sub

    Private Sub btnBuildEepFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBuildEepFile.Click
        If tbNameOfHexFile.Text = "" Then
            ' Same as for XML: the extension goes, "C:\fw\app.hex" becomes "C:\fw\app" before ".hex"
            ' is added.
            objIntelHex.XmlFilename = Path.ChangeExtension(objIntelHex.XmlFilename, Nothing)
        End If

        ' The hex output also goes to the temp folder, whatever directory the name had.
        objIntelHex.BuildIntelHexStream(LocalTempPath + ".hex", 0UI, UInteger.MaxValue)
    End Sub

    Private Sub cbCreateRandomArray_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbCreateRandomArray.CheckedChanged
        ' Fills only on checking, not on unchecking, using the last size set, which is 0 if never
        ' changed.
        If cbCreateRandomArray.Checked = True Then
            objIntelHex.generateRandomArray(randomByteArraySize)
        End If
    End Sub

    Private Sub numSizeRandomArray_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numSizeRandomArray.ValueChanged
        randomByteArraySize = numSizeRandomArray.Value
    End Sub

    Private Sub btnBuildBinaryFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBuildBinaryFile.Click
        ' No name is passed here, unlike the XML and hex outputs.
        objIntelHex.binaryFileGenerator()
    End Sub
End Class
