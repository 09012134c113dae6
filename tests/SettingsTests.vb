Imports System.IO
Imports Xunit

''' <summary>The settings in st32_config.ini in Documents (WriteRead_Config, modIni).</summary>
Public Class SettingsTests

    <Fact>
    Public Sub Settings_AreSavedAndReadBack()
        ' The file is deleted so that the values read back can only come from this save.
        File.Delete(get_ini_file_path())
        Dim saved As New frmD840x_Update
        saved.text_target_bootloader_id.Text = "65550"
        saved.chk_force_delay_mode.Checked = True
        saved.text_download_delay.Text = "1000"
        saved.chk_auto_erase.Checked = False
        ' True writes the settings, and the read below passes False.
        saved.WriteRead_Config(True)

        ' A fresh form starts with its own defaults, so matching values must come from the file.
        Dim read As New frmD840x_Update
        read.WriteRead_Config(False)
        Assert.Equal("65550", read.text_target_bootloader_id.Text)
        Assert.True(read.chk_force_delay_mode.Checked)
        Assert.Equal("1000", read.text_download_delay.Text)
        Assert.False(read.chk_auto_erase.Checked)
        Assert.Contains("[config]", File.ReadAllText(get_ini_file_path()))
    End Sub

    <Fact>
    Public Sub Settings_ReadBooleansAndIntegersByTheirRules()
        File.WriteAllLines(get_ini_file_path(), {"[config]", "a=Yes", "b=yup", "c=1", "d=No", "e=true", "n=abc", "m=42"})
        For Each c In {New With {.key = "a", .want = True}, New With {.key = "b", .want = True}, New With {.key = "c", .want = True},
                       New With {.key = "d", .want = False}, New With {.key = "e", .want = False}}
            ' Both the starting value and the default are the opposite of the expected one, so
            ' only the file can produce the expected value. Yes, yup and 1 read as True, and No
            ' and true read as False.
            Dim f = Not c.want
            WriteRead_Value(False, "config", c.key, f, Not c.want)
            Assert.True(c.want = f, c.key)
        Next
        Dim n = 7
        WriteRead_Value(False, "config", "n", n, 5)
        ' A value that is present but not a number reads as 0, not as the default of 5. Only a
        ' missing key gives the default.
        Assert.Equal(0, n)
        WriteRead_Value(False, "config", "m", n, 5)
        Assert.Equal(42, n)
        WriteRead_Value(False, "config", "missing", n, 5)
        Assert.Equal(5, n)
    End Sub
End Class
