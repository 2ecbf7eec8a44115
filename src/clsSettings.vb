' Holds the program's user settings in shared fields and stores them under one key in the current
' user's registry hive. Load must run before Save, because Load opens the key that Save writes
' through and fills each field from the registry or its default. Booleans are stored as
' "True"/"False" strings and integers as DWORD values. A failure in either method is shown through
' clsError and leaves the fields as they stood at that point.
Imports Microsoft.Win32

Public Class clsSettings

    Private Const cRegKeyPath As String = "Software\Example Author\CltInfo"
    Private Const cLastPath As String = "LastPath"
    Private Const cCltWait As String = "CLTWait"
    Private Const cDieAsArticle As String = "DieAsArticle"
    Private Const cFontSize As String = "FontSize"
    Private Const cObserveProductionYear As String = "ObserveProductionYear"
    Private Const cInstallPath As String = "InstallPath"

    Private Shared RegKey As RegistryKey

    Public Shared LastPath As String
    Public Shared CLTWait As Integer
    Public Shared DieAsArticle As Boolean
    Public Shared FontSize As Integer
    Public Shared ObserveProductionYear As Boolean

    Public Shared Sub Load()
        Try
            ' CreateSubKey opens the key, or creates it when absent, and returns it writable,
            ' which Save relies on.
            RegKey = Registry.CurrentUser.CreateSubKey(cRegKeyPath)
            LastPath = CType(RegKey.GetValue(cLastPath, String.Empty), String)
            CLTWait = CType(RegKey.GetValue(cCltWait, 5000), Integer)
            ' CType turns the stored "True" or "False" string into a Boolean, matching the way
            ' Save writes it.
            DieAsArticle = CType(RegKey.GetValue(cDieAsArticle, "False"), Boolean)
            FontSize = CType(RegKey.GetValue(cFontSize, 12), Integer)
            ObserveProductionYear = CType(RegKey.GetValue(cObserveProductionYear, "True"), Boolean)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Public Shared Sub Save()
        Try
            RegKey.SetValue(cLastPath, LastPath, RegistryValueKind.String)
            RegKey.SetValue(cCltWait, CLTWait, RegistryValueKind.DWord)
            RegKey.SetValue(cDieAsArticle, DieAsArticle.ToString, RegistryValueKind.String)
            RegKey.SetValue(cFontSize, FontSize, RegistryValueKind.DWord)
            RegKey.SetValue(cObserveProductionYear, ObserveProductionYear.ToString, RegistryValueKind.String)
            ' Also records the folder of the running application, which Load does not read back.
            RegKey.SetValue(cInstallPath, My.Application.Info.DirectoryPath)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

End Class
