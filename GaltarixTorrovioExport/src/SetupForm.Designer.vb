Imports Galtarix.TAPCommon.TAPControls

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SetupForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim nameLabel As System.Windows.Forms.Label
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SetupForm))
        Me.applyButton = New System.Windows.Forms.Button()
        Me._helpButton = New System.Windows.Forms.Button()
        Me.okButton = New System.Windows.Forms.Button()
        Me._cancelButton = New System.Windows.Forms.Button()
        Me.SetupTabControl = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.passwordTextBox = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.userTextBox = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.wsdlTextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.documentTab = New System.Windows.Forms.TabPage()
        Me.methodCombobox = New System.Windows.Forms.ComboBox()
        Me.contentTypeLabel = New System.Windows.Forms.Label()
        Me.requiredLegendLabel = New System.Windows.Forms.Label()
        Me.documentTAPLinks = New Galtarix.TAPCommon.TAPControls.TAPLinks()
        Me.bindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.connectorName = New System.Windows.Forms.TextBox()
        Me.contentTypeBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        nameLabel = New System.Windows.Forms.Label()
        Me.SetupTabControl.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.documentTab.SuspendLayout()
        CType(Me.bindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.contentTypeBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'nameLabel
        '
        resources.ApplyResources(nameLabel, "nameLabel")
        nameLabel.Name = "nameLabel"
        '
        'applyButton
        '
        resources.ApplyResources(Me.applyButton, "applyButton")
        Me.applyButton.Name = "applyButton"
        Me.applyButton.UseVisualStyleBackColor = True
        '
        '_helpButton
        '
        resources.ApplyResources(Me._helpButton, "_helpButton")
        Me._helpButton.Name = "_helpButton"
        Me._helpButton.UseVisualStyleBackColor = True
        '
        'okButton
        '
        Me.okButton.DialogResult = System.Windows.Forms.DialogResult.OK
        resources.ApplyResources(Me.okButton, "okButton")
        Me.okButton.Name = "okButton"
        Me.okButton.UseVisualStyleBackColor = True
        '
        '_cancelButton
        '
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me._cancelButton, "_cancelButton")
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.UseVisualStyleBackColor = True
        '
        'SetupTabControl
        '
        Me.SetupTabControl.Controls.Add(Me.TabPage1)
        Me.SetupTabControl.Controls.Add(Me.documentTab)
        resources.ApplyResources(Me.SetupTabControl, "SetupTabControl")
        Me.SetupTabControl.Name = "SetupTabControl"
        Me.SetupTabControl.SelectedIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Controls.Add(Me.wsdlTextBox)
        Me.TabPage1.Controls.Add(Me.Label1)
        resources.ApplyResources(Me.TabPage1, "TabPage1")
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.passwordTextBox)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.userTextBox)
        Me.GroupBox1.Controls.Add(Me.Label3)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'passwordTextBox
        '
        resources.ApplyResources(Me.passwordTextBox, "passwordTextBox")
        Me.passwordTextBox.Name = "passwordTextBox"
        Me.passwordTextBox.UseSystemPasswordChar = True
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'userTextBox
        '
        resources.ApplyResources(Me.userTextBox, "userTextBox")
        Me.userTextBox.Name = "userTextBox"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'wsdlTextBox
        '
        resources.ApplyResources(Me.wsdlTextBox, "wsdlTextBox")
        Me.wsdlTextBox.Name = "wsdlTextBox"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'documentTab
        '
        Me.documentTab.Controls.Add(Me.methodCombobox)
        Me.documentTab.Controls.Add(Me.contentTypeLabel)
        Me.documentTab.Controls.Add(Me.requiredLegendLabel)
        Me.documentTab.Controls.Add(Me.documentTAPLinks)
        resources.ApplyResources(Me.documentTab, "documentTab")
        Me.documentTab.Name = "documentTab"
        Me.documentTab.UseVisualStyleBackColor = True
        '
        'methodCombobox
        '
        Me.methodCombobox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.methodCombobox.FormattingEnabled = True
        resources.ApplyResources(Me.methodCombobox, "methodCombobox")
        Me.methodCombobox.Name = "methodCombobox"
        '
        'contentTypeLabel
        '
        resources.ApplyResources(Me.contentTypeLabel, "contentTypeLabel")
        Me.contentTypeLabel.Name = "contentTypeLabel"
        '
        'requiredLegendLabel
        '
        resources.ApplyResources(Me.requiredLegendLabel, "requiredLegendLabel")
        Me.requiredLegendLabel.Name = "requiredLegendLabel"
        '
        'documentTAPLinks
        '
        resources.ApplyResources(Me.documentTAPLinks, "documentTAPLinks")
        Me.documentTAPLinks.CustomMenuCaption = "Custom Constants"
        Me.documentTAPLinks.CustomMenuItems = New String(-1) {}
        Me.documentTAPLinks.DestinationHeadingText = "Method Elements"
        Me.documentTAPLinks.MaxEditTextLength = 254
        Me.documentTAPLinks.Name = "documentTAPLinks"
        Me.documentTAPLinks.RequiredAttributePrefix = "*"
        Me.documentTAPLinks.SourceHeadingText = "Galtarix Mappings"
        Me.documentTAPLinks.TabStop = False
        '
        'bindingSource
        '
        Me.bindingSource.DataSource = GetType(Galtarix.TAPCommon.TAPLib.IReleaseSetupDataNet)
        '
        'connectorName
        '
        resources.ApplyResources(Me.connectorName, "connectorName")
        Me.connectorName.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.bindingSource, "Name", True))
        Me.connectorName.Name = "connectorName"
        '
        'SetupForm
        '
        Me.AcceptButton = Me.okButton
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me._cancelButton
        Me.Controls.Add(Me.connectorName)
        Me.Controls.Add(nameLabel)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me.okButton)
        Me.Controls.Add(Me._helpButton)
        Me.Controls.Add(Me.applyButton)
        Me.Controls.Add(Me.SetupTabControl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SetupForm"
        Me.ShowInTaskbar = False
        Me.SetupTabControl.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.documentTab.ResumeLayout(False)
        Me.documentTab.PerformLayout()
        CType(Me.bindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.contentTypeBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents applyButton As System.Windows.Forms.Button
    Friend WithEvents _helpButton As System.Windows.Forms.Button
    Friend WithEvents okButton As System.Windows.Forms.Button
    Friend WithEvents SetupTabControl As System.Windows.Forms.TabControl
    Friend WithEvents documentTab As System.Windows.Forms.TabPage
    Friend WithEvents methodCombobox As System.Windows.Forms.ComboBox
    Friend WithEvents contentTypeLabel As System.Windows.Forms.Label
    Friend WithEvents requiredLegendLabel As System.Windows.Forms.Label
    Friend WithEvents documentTAPLinks As Galtarix.TAPCommon.TAPControls.TAPLinks
    Friend WithEvents connectorName As System.Windows.Forms.TextBox
    Friend WithEvents bindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents contentTypeBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents wsdlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents passwordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents userTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label

End Class
