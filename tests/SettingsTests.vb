Imports Microsoft.Win32
Imports Xunit

Public Class SettingsTests

    <Fact>
    Public Sub LoadReadsValuesInTheFormSaveWritesAndDefaultsAMissingOne()
        ' Writes the values clsSettings.Load reads: the number as a DWORD and the flags as the
        ' strings "True" and "False". FontSize is deleted (False means no error if it is already
        ' absent) so that its default gets tested.
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Example Author\CltInfo")
            key.SetValue("LastPath", "/data/exports", RegistryValueKind.String)
            key.SetValue("CLTWait", 7000, RegistryValueKind.DWord)
            key.SetValue("DieAsArticle", "True", RegistryValueKind.String)
            key.SetValue("ObserveProductionYear", "False", RegistryValueKind.String)
            key.DeleteValue("FontSize", False)
        End Using

        clsSettings.Load()

        Assert.Equal("/data/exports", clsSettings.LastPath)
        Assert.Equal(7000, clsSettings.CLTWait)
        Assert.True(clsSettings.DieAsArticle)
        Assert.False(clsSettings.ObserveProductionYear)
        ' FontSize was removed above, so 12 is the value Load gives for a missing entry.
        Assert.Equal(12, clsSettings.FontSize)
    End Sub

End Class
