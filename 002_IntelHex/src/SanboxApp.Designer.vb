<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SanboxApp
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnParseHexFile = New System.Windows.Forms.Button
        Me.btnSerializeToXml = New System.Windows.Forms.Button
        Me.btnDeserializeFromXml = New System.Windows.Forms.Button
        Me.btnBuildEepFile = New System.Windows.Forms.Button
        Me.tbNameOfXmlFile = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.tbNameOfHexFile = New System.Windows.Forms.TextBox
        Me.cbCreateRandomArray = New System.Windows.Forms.CheckBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.numSizeRandomArray = New System.Windows.Forms.NumericUpDown
        Me.btnBuildBinaryFile = New System.Windows.Forms.Button
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        CType(Me.numSizeRandomArray, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnParseHexFile
        '
        Me.btnParseHexFile.Location = New System.Drawing.Point(105, 62)
        Me.btnParseHexFile.Name = "btnParseHexFile"
        Me.btnParseHexFile.Size = New System.Drawing.Size(165, 23)
        Me.btnParseHexFile.TabIndex = 0
        Me.btnParseHexFile.Text = "Parse HEX File"
        Me.btnParseHexFile.UseVisualStyleBackColor = True
        '
        'btnSerializeToXml
        '
        Me.btnSerializeToXml.Location = New System.Drawing.Point(327, 62)
        Me.btnSerializeToXml.Name = "btnSerializeToXml"
        Me.btnSerializeToXml.Size = New System.Drawing.Size(165, 23)
        Me.btnSerializeToXml.TabIndex = 0
        Me.btnSerializeToXml.Text = "Serialize To XML"
        Me.btnSerializeToXml.UseVisualStyleBackColor = True
        '
        'btnDeserializeFromXml
        '
        Me.btnDeserializeFromXml.Location = New System.Drawing.Point(105, 150)
        Me.btnDeserializeFromXml.Name = "btnDeserializeFromXml"
        Me.btnDeserializeFromXml.Size = New System.Drawing.Size(165, 23)
        Me.btnDeserializeFromXml.TabIndex = 2
        Me.btnDeserializeFromXml.Text = "Deserialize From XML"
        Me.btnDeserializeFromXml.UseVisualStyleBackColor = True
        '
        'btnBuildEepFile
        '
        Me.btnBuildEepFile.Location = New System.Drawing.Point(327, 150)
        Me.btnBuildEepFile.Name = "btnBuildEepFile"
        Me.btnBuildEepFile.Size = New System.Drawing.Size(165, 23)
        Me.btnBuildEepFile.TabIndex = 1
        Me.btnBuildEepFile.Text = "Build HEX"
        Me.btnBuildEepFile.UseVisualStyleBackColor = True
        '
        'tbNameOfXmlFile
        '
        Me.tbNameOfXmlFile.Location = New System.Drawing.Point(327, 104)
        Me.tbNameOfXmlFile.Name = "tbNameOfXmlFile"
        Me.tbNameOfXmlFile.Size = New System.Drawing.Size(100, 20)
        Me.tbNameOfXmlFile.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(324, 88)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Name of XML File:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(421, 107)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(25, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = ".xml"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(421, 195)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(27, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = ".hex"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(324, 176)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(94, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Name of HEX File:"
        '
        'tbNameOfHexFile
        '
        Me.tbNameOfHexFile.Location = New System.Drawing.Point(327, 192)
        Me.tbNameOfHexFile.Name = "tbNameOfHexFile"
        Me.tbNameOfHexFile.Size = New System.Drawing.Size(100, 20)
        Me.tbNameOfHexFile.TabIndex = 6
        '
        'cbCreateRandomArray
        '
        Me.cbCreateRandomArray.AutoSize = True
        Me.cbCreateRandomArray.Location = New System.Drawing.Point(105, 264)
        Me.cbCreateRandomArray.Name = "cbCreateRandomArray"
        Me.cbCreateRandomArray.Size = New System.Drawing.Size(165, 17)
        Me.cbCreateRandomArray.TabIndex = 9
        Me.cbCreateRandomArray.Text = "Create Random Array of Size:"
        Me.cbCreateRandomArray.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(231, 289)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(32, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "bytes"
        '
        'numSizeRandomArray
        '
        Me.numSizeRandomArray.Location = New System.Drawing.Point(105, 287)
        Me.numSizeRandomArray.Maximum = New Decimal(New Integer() {1048576, 0, 0, 0})
        Me.numSizeRandomArray.Name = "numSizeRandomArray"
        Me.numSizeRandomArray.Size = New System.Drawing.Size(120, 20)
        Me.numSizeRandomArray.TabIndex = 12
        '
        'btnBuildBinaryFile
        '
        Me.btnBuildBinaryFile.Location = New System.Drawing.Point(327, 287)
        Me.btnBuildBinaryFile.Name = "btnBuildBinaryFile"
        Me.btnBuildBinaryFile.Size = New System.Drawing.Size(165, 23)
        Me.btnBuildBinaryFile.TabIndex = 13
        Me.btnBuildBinaryFile.Text = "Build Binary File"
        Me.btnBuildBinaryFile.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.ForeColor = System.Drawing.Color.Red
        Me.Label6.Location = New System.Drawing.Point(324, 265)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(183, 13)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "*Use only after Parse HEX File button"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.Color.Red
        Me.Label7.Location = New System.Drawing.Point(102, 310)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(187, 13)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "*Checking of Check Box creates array"
        '
        'SanboxApp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(598, 376)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.btnBuildBinaryFile)
        Me.Controls.Add(Me.numSizeRandomArray)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cbCreateRandomArray)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tbNameOfHexFile)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tbNameOfXmlFile)
        Me.Controls.Add(Me.btnDeserializeFromXml)
        Me.Controls.Add(Me.btnBuildEepFile)
        Me.Controls.Add(Me.btnSerializeToXml)
        Me.Controls.Add(Me.btnParseHexFile)
        Me.Name = "SanboxApp"
        Me.Text = "Intel Hex 16 Sandbox Application"
        CType(Me.numSizeRandomArray, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnParseHexFile As System.Windows.Forms.Button
    Friend WithEvents btnSerializeToXml As System.Windows.Forms.Button
    Friend WithEvents btnDeserializeFromXml As System.Windows.Forms.Button
    Friend WithEvents btnBuildEepFile As System.Windows.Forms.Button
    Friend WithEvents tbNameOfXmlFile As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tbNameOfHexFile As System.Windows.Forms.TextBox
    Friend WithEvents cbCreateRandomArray As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents numSizeRandomArray As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnBuildBinaryFile As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label

End Class
