<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
    Private components As System.ComponentModel.IContainer = Nothing

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Dim appearance13 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Me.lblCursorPosition = New Infragistics.Win.Misc.UltraLabel
        Me.lblRealTimeParsing = New Infragistics.Win.Misc.UltraLabel
        Me.ultraLabel1 = New Infragistics.Win.Misc.UltraLabel
        Me.txtEBNFDefinition = New System.Windows.Forms.RichTextBox
        Me.lblImportantNote = New Infragistics.Win.Misc.UltraLabel
        Me.lblEBNFDefinition = New Infragistics.Win.Misc.UltraLabel
        Me.groupInformation = New Infragistics.Win.Misc.UltraGroupBox
        Me.panelHeader = New Infragistics.Win.Misc.UltraPanel
        Me.lblSampleTitle = New Infragistics.Win.Misc.UltraLabel
        Me.txtEditor = New Parts_Of_Speech.RichSyntaxEditor
        CType(Me.groupInformation, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.groupInformation.SuspendLayout()
        Me.panelHeader.ClientArea.SuspendLayout()
        Me.panelHeader.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblCursorPosition
        '
        resources.ApplyResources(Me.lblCursorPosition, "lblCursorPosition")
        Me.lblCursorPosition.Name = "lblCursorPosition"
        '
        'lblRealTimeParsing
        '
        resources.ApplyResources(Me.lblRealTimeParsing, "lblRealTimeParsing")
        Me.lblRealTimeParsing.Name = "lblRealTimeParsing"
        '
        'ultraLabel1
        '
        resources.ApplyResources(Me.ultraLabel1, "ultraLabel1")
        Me.ultraLabel1.Name = "ultraLabel1"
        '
        'txtEBNFDefinition
        '
        resources.ApplyResources(Me.txtEBNFDefinition, "txtEBNFDefinition")
        Me.txtEBNFDefinition.Name = "txtEBNFDefinition"
        Me.txtEBNFDefinition.ReadOnly = True
        '
        'lblImportantNote
        '
        resources.ApplyResources(Me.lblImportantNote, "lblImportantNote")
        Me.lblImportantNote.Name = "lblImportantNote"
        '
        'lblEBNFDefinition
        '
        resources.ApplyResources(Me.lblEBNFDefinition, "lblEBNFDefinition")
        Me.lblEBNFDefinition.Name = "lblEBNFDefinition"
        '
        'groupInformation
        '
        resources.ApplyResources(Me.groupInformation, "groupInformation")
        Me.groupInformation.Controls.Add(Me.lblImportantNote)
        Me.groupInformation.Name = "groupInformation"
        '
        'panelHeader
        '
        Me.panelHeader.BorderStyle = Infragistics.Win.UIElementBorderStyle.Rounded4
        Me.panelHeader.ClientArea.Controls.Add(Me.lblSampleTitle)
        resources.ApplyResources(Me.panelHeader, "panelHeader")
        Me.panelHeader.Name = "panelHeader"
        '
        'lblSampleTitle
        '
        resources.ApplyResources(Me.lblSampleTitle, "lblSampleTitle")
        resources.ApplyResources(appearance13, "appearance13")
        resources.ApplyResources(appearance13.FontData, "appearance13.FontData")
        appearance13.ForceApplyResources = "FontData|"
        Me.lblSampleTitle.Appearance = appearance13
        Me.lblSampleTitle.Name = "lblSampleTitle"
        '
        'txtEditor
        '
        Me.txtEditor.ColorizedTerminalSymbolTokens = CType(resources.GetObject("txtEditor.ColorizedTerminalSymbolTokens"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.txtEditor.isPainted = True
        resources.ApplyResources(Me.txtEditor, "txtEditor")
        Me.txtEditor.Name = "txtEditor"
        '
        'frmMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.txtEditor)
        Me.Controls.Add(Me.lblCursorPosition)
        Me.Controls.Add(Me.lblRealTimeParsing)
        Me.Controls.Add(Me.ultraLabel1)
        Me.Controls.Add(Me.txtEBNFDefinition)
        Me.Controls.Add(Me.lblEBNFDefinition)
        Me.Controls.Add(Me.groupInformation)
        Me.Controls.Add(Me.panelHeader)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        AddHandler Me.Load, AddressOf Me.frmMain_Load
        CType(Me.groupInformation, System.ComponentModel.ISupportInitialize).EndInit()
        Me.groupInformation.ResumeLayout(False)
        Me.panelHeader.ClientArea.ResumeLayout(False)
        Me.panelHeader.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private lblCursorPosition As Infragistics.Win.Misc.UltraLabel
    Private lblRealTimeParsing As Infragistics.Win.Misc.UltraLabel
    Private ultraLabel1 As Infragistics.Win.Misc.UltraLabel
    Private txtEBNFDefinition As System.Windows.Forms.RichTextBox
    Private lblImportantNote As Infragistics.Win.Misc.UltraLabel
    Private lblEBNFDefinition As Infragistics.Win.Misc.UltraLabel
    Private groupInformation As Infragistics.Win.Misc.UltraGroupBox
    Private panelHeader As Infragistics.Win.Misc.UltraPanel
    Private lblSampleTitle As Infragistics.Win.Misc.UltraLabel
    Private txtEditor As Parts_Of_Speech.RichSyntaxEditor

End Class
