Partial Class OptionsForm
    Inherits Form

    Private _nudCheck As NumericUpDown
    Private _cmbCheckUnit As ComboBox
    Private _nudClear As NumericUpDown
    Private _cmbClearUnit As ComboBox
    Private _radNone As RadioButton
    Private _radConfirm As RadioButton
    Private _radCountdown As RadioButton
    Private _nudCountdown As NumericUpDown
    Private _chkBeep As CheckBox
    Private _chkNotify As CheckBox
    Private _chkSplash As CheckBox
    Private _chkStartup As CheckBox
    Private _chkEnabled As CheckBox
    Private _chkClearHistory As CheckBox
    Private _chkKeepPinned As CheckBox
    Private _chkHotkeyEnabled As CheckBox
    Private _cmbHotkey As ComboBox
    Private _cmbTheme As ComboBox
    Private _cmbUpdateCheck As ComboBox
    Private _lblPreview As Label
    Private _nudBinInterval As NumericUpDown
    Private _cmbBinUnit As ComboBox
    Private _chkBinEnabled As CheckBox
    Private _radBinNone As RadioButton
    Private _radBinConfirm As RadioButton
    Private _radBinCountdown As RadioButton
    Private _nudBinCountdown As NumericUpDown
    Private _chkBinBeep As CheckBox
    Private _chkScreenOff As CheckBox
    Private _cmbScreenOff As ComboBox
    Private _chkScreenLock As CheckBox
    Private _chkScreenHotkeyEnabled As CheckBox
    Private _cmbScreenHotkey As ComboBox
    Private _chkBinHotkeyEnabled As CheckBox
    Private _cmbBinHotkey As ComboBox
    Private _lblBinPreview As Label
    Private _tips As ToolTip
End Class
