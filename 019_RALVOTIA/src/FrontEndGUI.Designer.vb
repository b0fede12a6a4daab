<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrontEndGUI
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
        Me.TextBoxTemplate = New System.Windows.Forms.TextBox()
        Me.LabelTemplate = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.CheckBoxLayerNewVPFreeze = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLayerLock = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLayerFrozen = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLayerON = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLayerPlot = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLayerTransparancy = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLineWeight = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLayerLineType = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLayerColour = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLayerName = New System.Windows.Forms.CheckBox()
        Me.OpenFileDialogBrowseForSource = New System.Windows.Forms.OpenFileDialog()
        Me.ButtonBrowse2Source = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.RadioButtonQNEW = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCustom = New System.Windows.Forms.RadioButton()
        Me.ButtonHelp = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.CheckBoxDeleteUnmatchedFilters = New System.Windows.Forms.CheckBox()
        Me.CheckBoxImportMissingLineTypes = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLayerFilters = New System.Windows.Forms.CheckBox()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.ButtonLightsCameraAction = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.CheckBoxRenameByHandleMatch = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRenameBasedOnObjectDefaults = New System.Windows.Forms.CheckBox()
        Me.CheckBoxAddMissingLayers = New System.Windows.Forms.CheckBox()
        Me.CheckBoxAddLayersNotLinkedObjectDefaults = New System.Windows.Forms.CheckBox()
        Me.CheckBoxUpdateObjectDefaults = New System.Windows.Forms.CheckBox()
        Me.CheckBoxChangeEntities = New System.Windows.Forms.CheckBox()
        Me.CheckBoxUpdateLayerMods = New System.Windows.Forms.CheckBox()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        'TextBoxTemplate
        Me.TextBoxTemplate.Enabled = False
        Me.TextBoxTemplate.Location = New System.Drawing.Point(22, 78)
        Me.TextBoxTemplate.Name = "TextBoxTemplate"
        Me.TextBoxTemplate.Size = New System.Drawing.Size(426, 20)
        Me.TextBoxTemplate.TabIndex = 4
        Me.TextBoxTemplate.Text = "template file should be updated during form load"
        'LabelTemplate
        Me.LabelTemplate.AutoSize = True
        Me.LabelTemplate.Enabled = False
        Me.LabelTemplate.Location = New System.Drawing.Point(19, 56)
        Me.LabelTemplate.Name = "LabelTemplate"
        Me.LabelTemplate.Size = New System.Drawing.Size(183, 13)
        Me.LabelTemplate.TabIndex = 1
        Me.LabelTemplate.Text = "Template \ Drawing file (*.dwt, *.dwg)"
        'Button1
        Me.Button1.Location = New System.Drawing.Point(13, 410)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(231, 30)
        Me.Button1.TabIndex = 2
        Me.Button1.TabStop = False
        Me.Button1.Text = "Update Handle File (look at code !!)"
        Me.Button1.UseVisualStyleBackColor = True
        'Button2
        Me.Button2.Location = New System.Drawing.Point(131, 481)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(100, 48)
        Me.Button2.TabIndex = 3
        Me.Button2.TabStop = False
        Me.Button2.Text = "GO BABY GO"
        Me.Button2.UseVisualStyleBackColor = True
        'Button3
        Me.Button3.Location = New System.Drawing.Point(13, 482)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(80, 46)
        Me.Button3.TabIndex = 4
        Me.Button3.TabStop = False
        Me.Button3.Text = "FILTERS ONLY"
        Me.Button3.UseVisualStyleBackColor = True
        'GroupBox1
        Me.GroupBox1.Controls.Add(Me.CheckBoxLayerNewVPFreeze)
        Me.GroupBox1.Controls.Add(Me.CheckBoxLayerLock)
        Me.GroupBox1.Controls.Add(Me.CheckBoxLayerFrozen)
        Me.GroupBox1.Controls.Add(Me.CheckBoxLayerON)
        Me.GroupBox1.Controls.Add(Me.CheckBoxLayerPlot)
        Me.GroupBox1.Controls.Add(Me.CheckBoxLayerTransparancy)
        Me.GroupBox1.Controls.Add(Me.CheckBoxLineWeight)
        Me.GroupBox1.Controls.Add(Me.CheckBoxLayerLineType)
        Me.GroupBox1.Controls.Add(Me.CheckBoxLayerColour)
        Me.GroupBox1.Controls.Add(Me.CheckBoxLayerName)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 139)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(464, 86)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Layer Settings to be taken from Source"
        'CheckBoxLayerNewVPFreeze
        Me.CheckBoxLayerNewVPFreeze.AutoSize = True
        Me.CheckBoxLayerNewVPFreeze.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckBoxLayerNewVPFreeze.Location = New System.Drawing.Point(348, 57)
        Me.CheckBoxLayerNewVPFreeze.Name = "CheckBoxLayerNewVPFreeze"
        Me.CheckBoxLayerNewVPFreeze.Size = New System.Drawing.Size(100, 17)
        Me.CheckBoxLayerNewVPFreeze.TabIndex = 9
        Me.CheckBoxLayerNewVPFreeze.Text = "New VP Freeze"
        Me.CheckBoxLayerNewVPFreeze.UseVisualStyleBackColor = True
        'CheckBoxLayerLock
        Me.CheckBoxLayerLock.AutoSize = True
        Me.CheckBoxLayerLock.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckBoxLayerLock.Location = New System.Drawing.Point(348, 34)
        Me.CheckBoxLayerLock.Name = "CheckBoxLayerLock"
        Me.CheckBoxLayerLock.Size = New System.Drawing.Size(50, 17)
        Me.CheckBoxLayerLock.TabIndex = 8
        Me.CheckBoxLayerLock.Text = "Lock"
        Me.CheckBoxLayerLock.UseVisualStyleBackColor = True
        'CheckBoxLayerFrozen
        Me.CheckBoxLayerFrozen.AutoSize = True
        Me.CheckBoxLayerFrozen.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckBoxLayerFrozen.Location = New System.Drawing.Point(279, 57)
        Me.CheckBoxLayerFrozen.Name = "CheckBoxLayerFrozen"
        Me.CheckBoxLayerFrozen.Size = New System.Drawing.Size(58, 17)
        Me.CheckBoxLayerFrozen.TabIndex = 7
        Me.CheckBoxLayerFrozen.Text = "Frozen"
        Me.CheckBoxLayerFrozen.UseVisualStyleBackColor = True
        'CheckBoxLayerON
        Me.CheckBoxLayerON.AutoSize = True
        Me.CheckBoxLayerON.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckBoxLayerON.Location = New System.Drawing.Point(279, 34)
        Me.CheckBoxLayerON.Name = "CheckBoxLayerON"
        Me.CheckBoxLayerON.Size = New System.Drawing.Size(40, 17)
        Me.CheckBoxLayerON.TabIndex = 6
        Me.CheckBoxLayerON.Text = "On"
        Me.CheckBoxLayerON.UseVisualStyleBackColor = True
        'CheckBoxLayerPlot
        Me.CheckBoxLayerPlot.AutoSize = True
        Me.CheckBoxLayerPlot.Checked = True
        Me.CheckBoxLayerPlot.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxLayerPlot.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckBoxLayerPlot.Location = New System.Drawing.Point(181, 57)
        Me.CheckBoxLayerPlot.Name = "CheckBoxLayerPlot"
        Me.CheckBoxLayerPlot.Size = New System.Drawing.Size(47, 17)
        Me.CheckBoxLayerPlot.TabIndex = 5
        Me.CheckBoxLayerPlot.Text = " Plot"
        Me.CheckBoxLayerPlot.UseVisualStyleBackColor = True
        'CheckBoxLayerTransparancy
        Me.CheckBoxLayerTransparancy.AutoSize = True
        Me.CheckBoxLayerTransparancy.Checked = True
        Me.CheckBoxLayerTransparancy.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxLayerTransparancy.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckBoxLayerTransparancy.Location = New System.Drawing.Point(182, 34)
        Me.CheckBoxLayerTransparancy.Name = "CheckBoxLayerTransparancy"
        Me.CheckBoxLayerTransparancy.Size = New System.Drawing.Size(91, 17)
        Me.CheckBoxLayerTransparancy.TabIndex = 4
        Me.CheckBoxLayerTransparancy.Text = "Transparency"
        Me.CheckBoxLayerTransparancy.UseVisualStyleBackColor = True
        'CheckBoxLineWeight
        Me.CheckBoxLineWeight.AutoSize = True
        Me.CheckBoxLineWeight.Checked = True
        Me.CheckBoxLineWeight.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxLineWeight.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckBoxLineWeight.Location = New System.Drawing.Point(95, 57)
        Me.CheckBoxLineWeight.Name = "CheckBoxLineWeight"
        Me.CheckBoxLineWeight.Size = New System.Drawing.Size(80, 17)
        Me.CheckBoxLineWeight.TabIndex = 3
        Me.CheckBoxLineWeight.Text = "LineWeight"
        Me.CheckBoxLineWeight.UseVisualStyleBackColor = True
        'CheckBoxLayerLineType
        Me.CheckBoxLayerLineType.AutoSize = True
        Me.CheckBoxLayerLineType.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckBoxLayerLineType.Location = New System.Drawing.Point(95, 34)
        Me.CheckBoxLayerLineType.Name = "CheckBoxLayerLineType"
        Me.CheckBoxLayerLineType.Size = New System.Drawing.Size(70, 17)
        Me.CheckBoxLayerLineType.TabIndex = 2
        Me.CheckBoxLayerLineType.Text = "LineType"
        Me.CheckBoxLayerLineType.UseVisualStyleBackColor = True
        'CheckBoxLayerColour
        Me.CheckBoxLayerColour.AutoSize = True
        Me.CheckBoxLayerColour.Checked = True
        Me.CheckBoxLayerColour.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxLayerColour.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckBoxLayerColour.Location = New System.Drawing.Point(22, 57)
        Me.CheckBoxLayerColour.Name = "CheckBoxLayerColour"
        Me.CheckBoxLayerColour.Size = New System.Drawing.Size(56, 17)
        Me.CheckBoxLayerColour.TabIndex = 1
        Me.CheckBoxLayerColour.Text = "Colour"
        Me.CheckBoxLayerColour.UseVisualStyleBackColor = True
        'CheckBoxLayerName
        Me.CheckBoxLayerName.AutoSize = True
        Me.CheckBoxLayerName.Checked = True
        Me.CheckBoxLayerName.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxLayerName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckBoxLayerName.Location = New System.Drawing.Point(22, 34)
        Me.CheckBoxLayerName.Name = "CheckBoxLayerName"
        Me.CheckBoxLayerName.Size = New System.Drawing.Size(54, 17)
        Me.CheckBoxLayerName.TabIndex = 0
        Me.CheckBoxLayerName.Text = "Name"
        Me.CheckBoxLayerName.UseVisualStyleBackColor = True
        'OpenFileDialogBrowseForSource
        Me.OpenFileDialogBrowseForSource.Filter = "Template files (*.dwt)|*.dwt|Drawing files (*.dwg)|*.dwg"
        Me.OpenFileDialogBrowseForSource.FilterIndex = 2
        Me.OpenFileDialogBrowseForSource.Title = "Select a template of a drawing"
        'ButtonBrowse2Source
        Me.ButtonBrowse2Source.Enabled = False
        Me.ButtonBrowse2Source.Location = New System.Drawing.Point(379, 27)
        Me.ButtonBrowse2Source.Name = "ButtonBrowse2Source"
        Me.ButtonBrowse2Source.Size = New System.Drawing.Size(69, 34)
        Me.ButtonBrowse2Source.TabIndex = 3
        Me.ButtonBrowse2Source.Text = "Browse"
        Me.ButtonBrowse2Source.UseVisualStyleBackColor = True
        'GroupBox2
        Me.GroupBox2.Controls.Add(Me.RadioButtonQNEW)
        Me.GroupBox2.Controls.Add(Me.RadioButtonCustom)
        Me.GroupBox2.Controls.Add(Me.ButtonBrowse2Source)
        Me.GroupBox2.Controls.Add(Me.TextBoxTemplate)
        Me.GroupBox2.Controls.Add(Me.LabelTemplate)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(464, 121)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Source Template"
        'RadioButtonQNEW
        Me.RadioButtonQNEW.AutoSize = True
        Me.RadioButtonQNEW.Checked = True
        Me.RadioButtonQNEW.Location = New System.Drawing.Point(22, 27)
        Me.RadioButtonQNEW.Name = "RadioButtonQNEW"
        Me.RadioButtonQNEW.Size = New System.Drawing.Size(143, 17)
        Me.RadioButtonQNEW.TabIndex = 1
        Me.RadioButtonQNEW.TabStop = True
        Me.RadioButtonQNEW.Text = "Current QNEW Template"
        Me.RadioButtonQNEW.UseVisualStyleBackColor = True
        'RadioButtonCustom
        Me.RadioButtonCustom.AutoSize = True
        Me.RadioButtonCustom.Location = New System.Drawing.Point(182, 27)
        Me.RadioButtonCustom.Name = "RadioButtonCustom"
        Me.RadioButtonCustom.Size = New System.Drawing.Size(161, 17)
        Me.RadioButtonCustom.TabIndex = 2
        Me.RadioButtonCustom.Text = "Custom Template or Drawing"
        Me.RadioButtonCustom.UseVisualStyleBackColor = True
        'ButtonHelp
        Me.ButtonHelp.Location = New System.Drawing.Point(13, 312)
        Me.ButtonHelp.Name = "ButtonHelp"
        Me.ButtonHelp.Size = New System.Drawing.Size(77, 48)
        Me.ButtonHelp.TabIndex = 3
        Me.ButtonHelp.Text = "Help"
        Me.ButtonHelp.UseVisualStyleBackColor = True
        'ButtonCancel
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(291, 312)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(77, 48)
        Me.ButtonCancel.TabIndex = 4
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        'GroupBox3
        Me.GroupBox3.Controls.Add(Me.CheckBoxDeleteUnmatchedFilters)
        Me.GroupBox3.Controls.Add(Me.CheckBoxImportMissingLineTypes)
        Me.GroupBox3.Controls.Add(Me.CheckBoxLayerFilters)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 232)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(464, 63)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Other Options"
        'CheckBoxDeleteUnmatchedFilters
        Me.CheckBoxDeleteUnmatchedFilters.AutoSize = True
        Me.CheckBoxDeleteUnmatchedFilters.Checked = True
        Me.CheckBoxDeleteUnmatchedFilters.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxDeleteUnmatchedFilters.Location = New System.Drawing.Point(156, 33)
        Me.CheckBoxDeleteUnmatchedFilters.Name = "CheckBoxDeleteUnmatchedFilters"
        Me.CheckBoxDeleteUnmatchedFilters.Size = New System.Drawing.Size(145, 17)
        Me.CheckBoxDeleteUnmatchedFilters.TabIndex = 1
        Me.CheckBoxDeleteUnmatchedFilters.Text = "Delete Unmatched Filters"
        Me.CheckBoxDeleteUnmatchedFilters.UseVisualStyleBackColor = True
        'CheckBoxImportMissingLineTypes
        Me.CheckBoxImportMissingLineTypes.AutoSize = True
        Me.CheckBoxImportMissingLineTypes.Enabled = False
        Me.CheckBoxImportMissingLineTypes.Location = New System.Drawing.Point(313, 33)
        Me.CheckBoxImportMissingLineTypes.Name = "CheckBoxImportMissingLineTypes"
        Me.CheckBoxImportMissingLineTypes.Size = New System.Drawing.Size(145, 17)
        Me.CheckBoxImportMissingLineTypes.TabIndex = 2
        Me.CheckBoxImportMissingLineTypes.Text = "Import Missing LineTypes"
        Me.CheckBoxImportMissingLineTypes.UseVisualStyleBackColor = True
        'CheckBoxLayerFilters
        Me.CheckBoxLayerFilters.AutoSize = True
        Me.CheckBoxLayerFilters.Checked = True
        Me.CheckBoxLayerFilters.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxLayerFilters.Location = New System.Drawing.Point(22, 33)
        Me.CheckBoxLayerFilters.Name = "CheckBoxLayerFilters"
        Me.CheckBoxLayerFilters.Size = New System.Drawing.Size(120, 17)
        Me.CheckBoxLayerFilters.TabIndex = 0
        Me.CheckBoxLayerFilters.Text = "Update Layer Filters"
        Me.CheckBoxLayerFilters.UseVisualStyleBackColor = True
        'Button4
        Me.Button4.Location = New System.Drawing.Point(13, 528)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(218, 30)
        Me.Button4.TabIndex = 12
        Me.Button4.TabStop = False
        Me.Button4.Text = "inte"
        Me.Button4.UseVisualStyleBackColor = True
        'Button5
        Me.Button5.Location = New System.Drawing.Point(331, 549)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(46, 30)
        Me.Button5.TabIndex = 13
        Me.Button5.TabStop = False
        Me.Button5.Text = "ROCK"
        Me.Button5.UseVisualStyleBackColor = True
        'ButtonLightsCameraAction
        Me.ButtonLightsCameraAction.Location = New System.Drawing.Point(376, 312)
        Me.ButtonLightsCameraAction.Name = "ButtonLightsCameraAction"
        Me.ButtonLightsCameraAction.Size = New System.Drawing.Size(100, 48)
        Me.ButtonLightsCameraAction.TabIndex = 5
        Me.ButtonLightsCameraAction.Text = "Update Layers"
        Me.ButtonLightsCameraAction.UseVisualStyleBackColor = True
        'Button6
        Me.Button6.Location = New System.Drawing.Point(254, 549)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(47, 30)
        Me.Button6.TabIndex = 18
        Me.Button6.TabStop = False
        Me.Button6.Text = "TEST"
        Me.Button6.UseVisualStyleBackColor = True
        'CheckBoxRenameByHandleMatch
        Me.CheckBoxRenameByHandleMatch.AutoSize = True
        Me.CheckBoxRenameByHandleMatch.Checked = True
        Me.CheckBoxRenameByHandleMatch.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxRenameByHandleMatch.Location = New System.Drawing.Point(271, 385)
        Me.CheckBoxRenameByHandleMatch.Name = "CheckBoxRenameByHandleMatch"
        Me.CheckBoxRenameByHandleMatch.Size = New System.Drawing.Size(142, 17)
        Me.CheckBoxRenameByHandleMatch.TabIndex = 19
        Me.CheckBoxRenameByHandleMatch.TabStop = False
        Me.CheckBoxRenameByHandleMatch.Text = "RenameByHandleMatch"
        Me.CheckBoxRenameByHandleMatch.UseVisualStyleBackColor = True
        'CheckBoxRenameBasedOnObjectDefaults
        Me.CheckBoxRenameBasedOnObjectDefaults.AutoSize = True
        Me.CheckBoxRenameBasedOnObjectDefaults.Checked = True
        Me.CheckBoxRenameBasedOnObjectDefaults.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxRenameBasedOnObjectDefaults.Location = New System.Drawing.Point(271, 408)
        Me.CheckBoxRenameBasedOnObjectDefaults.Name = "CheckBoxRenameBasedOnObjectDefaults"
        Me.CheckBoxRenameBasedOnObjectDefaults.Size = New System.Drawing.Size(180, 17)
        Me.CheckBoxRenameBasedOnObjectDefaults.TabIndex = 20
        Me.CheckBoxRenameBasedOnObjectDefaults.TabStop = False
        Me.CheckBoxRenameBasedOnObjectDefaults.Text = "RenameBasedOnObjectDefaults"
        Me.CheckBoxRenameBasedOnObjectDefaults.UseVisualStyleBackColor = True
        'CheckBoxAddMissingLayers
        Me.CheckBoxAddMissingLayers.AutoSize = True
        Me.CheckBoxAddMissingLayers.Checked = True
        Me.CheckBoxAddMissingLayers.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxAddMissingLayers.Location = New System.Drawing.Point(271, 431)
        Me.CheckBoxAddMissingLayers.Name = "CheckBoxAddMissingLayers"
        Me.CheckBoxAddMissingLayers.Size = New System.Drawing.Size(111, 17)
        Me.CheckBoxAddMissingLayers.TabIndex = 21
        Me.CheckBoxAddMissingLayers.TabStop = False
        Me.CheckBoxAddMissingLayers.Text = "AddMissingLayers"
        Me.CheckBoxAddMissingLayers.UseVisualStyleBackColor = True
        'CheckBoxAddLayersNotLinkedObjectDefaults
        Me.CheckBoxAddLayersNotLinkedObjectDefaults.AutoSize = True
        Me.CheckBoxAddLayersNotLinkedObjectDefaults.Checked = True
        Me.CheckBoxAddLayersNotLinkedObjectDefaults.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxAddLayersNotLinkedObjectDefaults.Location = New System.Drawing.Point(271, 454)
        Me.CheckBoxAddLayersNotLinkedObjectDefaults.Name = "CheckBoxAddLayersNotLinkedObjectDefaults"
        Me.CheckBoxAddLayersNotLinkedObjectDefaults.Size = New System.Drawing.Size(190, 17)
        Me.CheckBoxAddLayersNotLinkedObjectDefaults.TabIndex = 22
        Me.CheckBoxAddLayersNotLinkedObjectDefaults.TabStop = False
        Me.CheckBoxAddLayersNotLinkedObjectDefaults.Text = "AddLayersNotLinkedObjectDefault"
        Me.CheckBoxAddLayersNotLinkedObjectDefaults.UseVisualStyleBackColor = True
        'CheckBoxUpdateObjectDefaults
        Me.CheckBoxUpdateObjectDefaults.AutoSize = True
        Me.CheckBoxUpdateObjectDefaults.Checked = True
        Me.CheckBoxUpdateObjectDefaults.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxUpdateObjectDefaults.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CheckBoxUpdateObjectDefaults.ForeColor = System.Drawing.Color.Cornsilk
        Me.CheckBoxUpdateObjectDefaults.Location = New System.Drawing.Point(271, 477)
        Me.CheckBoxUpdateObjectDefaults.Name = "CheckBoxUpdateObjectDefaults"
        Me.CheckBoxUpdateObjectDefaults.Size = New System.Drawing.Size(137, 18)
        Me.CheckBoxUpdateObjectDefaults.TabIndex = 23
        Me.CheckBoxUpdateObjectDefaults.TabStop = False
        Me.CheckBoxUpdateObjectDefaults.Text = "UpdateObjectDefaults"
        Me.CheckBoxUpdateObjectDefaults.UseVisualStyleBackColor = True
        'CheckBoxChangeEntities
        Me.CheckBoxChangeEntities.AutoSize = True
        Me.CheckBoxChangeEntities.Checked = True
        Me.CheckBoxChangeEntities.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxChangeEntities.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CheckBoxChangeEntities.ForeColor = System.Drawing.Color.Cornsilk
        Me.CheckBoxChangeEntities.Location = New System.Drawing.Point(271, 501)
        Me.CheckBoxChangeEntities.Name = "CheckBoxChangeEntities"
        Me.CheckBoxChangeEntities.Size = New System.Drawing.Size(103, 18)
        Me.CheckBoxChangeEntities.TabIndex = 24
        Me.CheckBoxChangeEntities.TabStop = False
        Me.CheckBoxChangeEntities.Text = "ChangeEntities"
        Me.CheckBoxChangeEntities.UseVisualStyleBackColor = True
        'CheckBoxUpdateLayerMods
        Me.CheckBoxUpdateLayerMods.AutoSize = True
        Me.CheckBoxUpdateLayerMods.Checked = True
        Me.CheckBoxUpdateLayerMods.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxUpdateLayerMods.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CheckBoxUpdateLayerMods.ForeColor = System.Drawing.Color.Cornsilk
        Me.CheckBoxUpdateLayerMods.Location = New System.Drawing.Point(270, 525)
        Me.CheckBoxUpdateLayerMods.Name = "CheckBoxUpdateLayerMods"
        Me.CheckBoxUpdateLayerMods.Size = New System.Drawing.Size(155, 18)
        Me.CheckBoxUpdateLayerMods.TabIndex = 25
        Me.CheckBoxUpdateLayerMods.TabStop = False
        Me.CheckBoxUpdateLayerMods.Text = "UpdateLayerModsIfFound"
        Me.CheckBoxUpdateLayerMods.UseVisualStyleBackColor = True
        'Button7
        Me.Button7.Location = New System.Drawing.Point(13, 374)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(231, 30)
        Me.Button7.TabIndex = 26
        Me.Button7.TabStop = False
        Me.Button7.Text = "HandleTest"
        Me.Button7.UseVisualStyleBackColor = True
        'Button8
        Me.Button8.Location = New System.Drawing.Point(13, 446)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(231, 30)
        Me.Button8.TabIndex = 27
        Me.Button8.TabStop = False
        Me.Button8.Text = "TEST MAPPING TABLE"
        Me.Button8.UseVisualStyleBackColor = True
        'FrontEndGUI
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(486, 371)
        Me.Controls.Add(Me.Button8)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.CheckBoxUpdateLayerMods)
        Me.Controls.Add(Me.CheckBoxChangeEntities)
        Me.Controls.Add(Me.CheckBoxUpdateObjectDefaults)
        Me.Controls.Add(Me.CheckBoxAddLayersNotLinkedObjectDefaults)
        Me.Controls.Add(Me.CheckBoxAddMissingLayers)
        Me.Controls.Add(Me.CheckBoxRenameBasedOnObjectDefaults)
        Me.Controls.Add(Me.CheckBoxRenameByHandleMatch)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.ButtonLightsCameraAction)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonHelp)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FrontEndGUI"
        Me.Text = "SYSATIX Legacy Layer Update Tool"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TextBoxTemplate As TextBox
    Friend WithEvents LabelTemplate As Label
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents OpenFileDialogBrowseForSource As OpenFileDialog
    Friend WithEvents ButtonBrowse2Source As Button
    Friend WithEvents CheckBoxLayerNewVPFreeze As CheckBox
    Friend WithEvents CheckBoxLayerLock As CheckBox
    Friend WithEvents CheckBoxLayerFrozen As CheckBox
    Friend WithEvents CheckBoxLayerON As CheckBox
    Friend WithEvents CheckBoxLayerPlot As CheckBox
    Friend WithEvents CheckBoxLayerTransparancy As CheckBox
    Friend WithEvents CheckBoxLineWeight As CheckBox
    Friend WithEvents CheckBoxLayerLineType As CheckBox
    Friend WithEvents CheckBoxLayerColour As CheckBox
    Friend WithEvents CheckBoxLayerName As CheckBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents RadioButtonCustom As RadioButton
    Friend WithEvents ButtonHelp As Button
    Friend WithEvents RadioButtonQNEW As RadioButton
    Friend WithEvents ButtonCancel As Button
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents CheckBoxImportMissingLineTypes As CheckBox
    Friend WithEvents CheckBoxLayerFilters As CheckBox
    Friend WithEvents CheckBoxDeleteUnmatchedFilters As CheckBox
    Friend WithEvents Button4 As Button
    Friend WithEvents Button5 As Button
    Friend WithEvents ButtonLightsCameraAction As Button
    Friend WithEvents Button6 As Button
    Friend WithEvents CheckBoxRenameByHandleMatch As CheckBox
    Friend WithEvents CheckBoxRenameBasedOnObjectDefaults As CheckBox
    Friend WithEvents CheckBoxAddMissingLayers As CheckBox
    Friend WithEvents CheckBoxAddLayersNotLinkedObjectDefaults As CheckBox
    Friend WithEvents CheckBoxUpdateObjectDefaults As CheckBox
    Friend WithEvents CheckBoxChangeEntities As CheckBox
    Friend WithEvents CheckBoxUpdateLayerMods As CheckBox
    Friend WithEvents Button7 As Button
    Friend WithEvents Button8 As Button
End Class
