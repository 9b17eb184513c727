' Declares the form's controls and components as Friend WithEvents fields, so any method of
' EspressoForm whose Handles clause names one of them is wired to that object's events. Assigning
' a new instance to one of these fields detaches the handlers from the old object and attaches
' them to the new one. Unless that rewiring is intended, each field should be set once, before the
' form is shown. The alias and type-member imports let code in this file use those names
' unqualified.
Imports Licensing = Xheo.Licensing.ExtendedLicenseProvider
Imports System.Data.SqlTypes
Imports System.Globalization.DateTimeFormatInfo
Imports System.Globalization.DateTimeStyles

Imports System.ComponentModel.Design
Imports System.Windows.Forms
Imports System.Security.Cryptography

Imports System.Web.HttpUtility

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents ItemList As System.Windows.Forms.ListBox
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents OptionsGroup As System.Windows.Forms.GroupBox
    Friend WithEvents ContentPanel As System.Windows.Forms.Panel
    Friend WithEvents SearchBox As System.Windows.Forms.TextBox
    Friend WithEvents OpenDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents PathLabel As System.Windows.Forms.Label
    Friend WithEvents FilterCombo As System.Windows.Forms.ComboBox
    Friend WithEvents PreviewBox As System.Windows.Forms.PictureBox
    Friend WithEvents LeftPanel As System.Windows.Forms.Panel
    Friend WithEvents RightPanel As System.Windows.Forms.Panel
    Friend WithEvents IconList As System.Windows.Forms.ImageList
    Friend WithEvents MainSplitter As System.Windows.Forms.Splitter
    Friend WithEvents RunButton As System.Windows.Forms.Button
    Friend WithEvents StopButton As System.Windows.Forms.Button
    Friend WithEvents ClearButton As System.Windows.Forms.Button
    Friend WithEvents SettingsTab As Crownwood.Magic.Controls.TabPage
    Friend WithEvents MainTab As Crownwood.Magic.Controls.TabPage
    Friend WithEvents MainMenu As Crownwood.Magic.Menus.MenuControl
    Friend WithEvents FormatGroup As System.Windows.Forms.GroupBox
    Friend WithEvents SourceGroup As System.Windows.Forms.GroupBox
    Friend WithEvents DropPanel As System.Windows.Forms.Panel
    Friend WithEvents ListContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents FileMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents EditMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents HelpMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents FileView As System.Windows.Forms.ListView
    Friend WithEvents NextButton As System.Windows.Forms.Button
    Friend WithEvents BottomPanel As System.Windows.Forms.Panel
    Friend WithEvents ResultView As System.Windows.Forms.ListView
    Friend WithEvents NameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents SizeColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents TreeContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents CopyMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents PasteMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents AdvancedGroup As System.Windows.Forms.GroupBox
    Friend WithEvents FirstRadio As System.Windows.Forms.RadioButton
    Friend WithEvents ModeGroup As System.Windows.Forms.GroupBox
    Friend WithEvents SecondRadio As System.Windows.Forms.RadioButton
    Friend WithEvents LogoBox As System.Windows.Forms.PictureBox
    Friend WithEvents DataGrid As Xceed.Grid.GridControl
    Friend WithEvents ExitMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents SaveButton As System.Windows.Forms.Button
    ''' <summary>
    ''' Shadows hides the inherited Form.CancelButton, so inside EspressoForm this name means this
    ''' Button field, not the form's Escape-key button; that setting is reached only through
    ''' MyBase.CancelButton or a Form-typed reference.
    ''' </summary>
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents HintTip As System.Windows.Forms.ToolTip
    Friend WithEvents HintLabel As System.Windows.Forms.Label
    Friend WithEvents ApplyButton As System.Windows.Forms.Button
    Friend WithEvents ToolbarIcons As System.Windows.Forms.ImageList
    Friend WithEvents SortCombo As System.Windows.Forms.ComboBox
    Friend WithEvents SaveDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents SideSplitter As System.Windows.Forms.Splitter
    ''' <summary>
    ''' Shadows hides the inherited Boolean Form.HelpButton that shows the title-bar help button;
    ''' MyBase.HelpButton still reaches that setting, while this name is a plain Button.
    ''' </summary>
    Friend Shadows WithEvents HelpButton As System.Windows.Forms.Button
    Friend WithEvents ResetButton As System.Windows.Forms.Button
    Friend WithEvents OptionsTab As Crownwood.Magic.Controls.TabPage
    Friend WithEvents SidePanel As System.Windows.Forms.Panel
    Friend WithEvents ZoomBar As System.Windows.Forms.TrackBar
    Friend WithEvents PreviewContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents ViewMenuItem As System.Windows.Forms.MenuItem

End Class
