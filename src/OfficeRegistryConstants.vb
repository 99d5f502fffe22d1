' Shared constants for Office registry paths, the Add-in Manager and Options subkey names, and
' default number and date formats.
Option Explicit On

Friend Class OfficeRegistryConstants
  Friend Const DefaultVersionFlag = 1
  Friend Const NumberFormatGeneral = "G/通用格式"
  Friend Const DateFormat = "m/d/yyyy"
  Friend Const OfficeRegistryPath = "Software\Microsoft\Office\"
  Friend Const AddInManagerKeyName = "\Excel\Add-in Manager"
  Friend Const OptionsKeyName = "\Excel\Options"

  Friend Const EmptyString As String = ""
End Class
