''' <summary>
''' frmSettei and frmURL opened with ShowDialog as a caller does (examples/Dialogs):
''' shared/JOBS.md jobs 7 and 8. They keep albeVo.ini and albeVoWin.ini beside albeVo.exe.
''' </summary>
Public Class DialogTests
    Implements IDisposable

    ''' <summary>
    ''' The ini paths are resolved in the folder of the assembly that holds frmSettei, so the tests
    ''' read and delete the same albeVo.ini and albeVoWin.ini that the dialogs use beside
    ''' albeVo.exe.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(frmSettei).Assembly.Location)
    Private Shared ReadOnly SettingsFile As String = Path.Combine(Folder, "albeVo.ini")
    Private Shared ReadOnly PlacementFile As String = Path.Combine(Folder, "albeVoWin.ini")

    ''' <summary>
    ''' xUnit creates a new instance for each test and disposes it afterwards, so calling Dispose
    ''' here as well means every test both starts and ends with neither ini file present.
    ''' </summary>
    Public Sub New()
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' File.Delete does not throw when the file is already absent, so this also works on the
        ' first run.
        File.Delete(SettingsFile)
        File.Delete(PlacementFile)
    End Sub

    ''' <summary>
    ''' ShowDialog blocks in a modal loop until the form closes, so the test's actions run from the
    ''' Shown event inside that loop; whenShown must end by closing the dialog, or this call never
    ''' returns. The Using disposes the form, because a form shown modally is not disposed when it
    ''' closes.
    ''' </summary>
    Private Shared Function ShowDialog(dialog As Form, whenShown As Action(Of Form)) As DialogResult
        AddHandler dialog.Shown, Sub() whenShown(dialog)
        Using dialog
            Return dialog.ShowDialog()
        End Using
    End Function

    Private Shared Sub Press(dialog As Form, button As String)
        ' Looks the button up by name among the form's top-level controls; a missing name fails
        ' with an exception, and PerformClick runs the Click handlers as a user's click would.
        CType(dialog.Controls(button), Button).PerformClick()
    End Sub

    Private Shared Function Setting(key As String) As String
        ' Reads albeVo.ini afresh on each call and takes the key from its [Config] section; this
        ' throws if the file was never written.
        Return ScratchAlbeVo.IniValue(File.ReadAllText(SettingsFile), "Config", key)
    End Function

    <Fact>
    Public Sub SetteiSavesBothAndTheDialogsShowThemAgain()
        Dim result As DialogResult = ShowDialog(New frmSettei(),
            Sub(dialog)
                dialog.Controls("txtDataDyna").Text = "/data/datadyna.mdb"
                dialog.Controls("txtURL").Text = "http://localhost/report"
                Press(dialog, "btnSave")
            End Sub)
        Assert.Equal(DialogResult.OK, result)
        Assert.Equal("/data/datadyna.mdb", Setting("DataDyna"))
        Assert.Equal("http://localhost/report", Setting("GaibuURL"))

        ' Fresh instances of both dialogs are expected to load the saved values back; shown is
        ' captured by the Shown handlers and read once each dialog has closed.
        Dim shown As String = ""
        ShowDialog(New frmSettei(), Sub(dialog)
                                        shown = dialog.Controls("txtDataDyna").Text & " " & dialog.Controls("txtURL").Text
                                        Press(dialog, "btnCan")
                                    End Sub)
        Assert.Equal("/data/datadyna.mdb http://localhost/report", shown)
        ShowDialog(New frmURL(), Sub(dialog)
                                     shown = dialog.Controls("txtURL").Text
                                     dialog.Close()
                                 End Sub)
        Assert.Equal("http://localhost/report", shown)
    End Sub

    <Fact>
    Public Sub SetteiCancelWritesNothing()
        Dim result As DialogResult = ShowDialog(New frmSettei(),
            Sub(dialog)
                dialog.Controls("txtURL").Text = "http://localhost/report"
                Press(dialog, "btnCan")
            End Sub)
        ' The file must not exist at all, since the constructor deleted it and Cancel is expected
        ' to write nothing.
        Assert.Equal(DialogResult.Cancel, result)
        Assert.False(File.Exists(SettingsFile))
    End Sub

    <Fact>
    Public Sub UrlDialogCloseSavesTheUrlAndItsPlacement()
        ShowDialog(New frmURL(), Sub(dialog)
                                     dialog.Controls("txtURL").Text = "http://localhost/chart"
                                     dialog.Location = New Point(120, 90)
                                     ' On frmURL, closing with btnCan is still expected to save
                                     ' both the URL and the moved location.
                                     Press(dialog, "btnCan")
                                 End Sub)
        Assert.Equal("http://localhost/chart", Setting("GaibuURL"))
        Assert.Equal("120", ScratchAlbeVo.IniValue(File.ReadAllText(PlacementFile), "Window", "WinLeft"))

        ' A second frmURL reads its Location in Shown, after any saved placement has been applied,
        ' and it should be 120,90.
        Dim location As Point
        ShowDialog(New frmURL(), Sub(dialog)
                                     location = dialog.Location
                                     dialog.Close()
                                 End Sub)
        Assert.Equal(New Point(120, 90), location)
    End Sub

    <Fact>
    Public Sub KakuninAndHirakuHandTheAddressWithoutQuotesToExplorer()
        ' A unique temporary folder holds a shell script named explorer that is placed first on
        ' PATH; the script appends its arguments as one line to opened.txt, so each launch leaves
        ' exactly one line.
        Dim bin As String = Path.Combine(Path.GetTempPath(), "explorer-" & Guid.NewGuid().ToString("N"))
        Dim opened As String = Path.Combine(bin, "opened.txt")
        Directory.CreateDirectory(bin)
        File.WriteAllText(Path.Combine(bin, "explorer"), "#!/bin/sh" & vbLf & "echo ""$@"" >> " & opened & vbLf)
        ScratchAlbeVo.Run("chmod", "+x " & Path.Combine(bin, "explorer"))
        Dim searchPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & ":" & searchPath)
        Try
            ShowDialog(New frmSettei(), Sub(dialog)
                                            dialog.Controls("txtURL").Text = "http://localhost/a""b"
                                            Press(dialog, "cmdCHK")
                                            Press(dialog, "btnCan")
                                        End Sub)
            ShowDialog(New frmURL(), Sub(dialog)
                                         dialog.Controls("txtURL").Text = "http://localhost/c"
                                         Press(dialog, "btnSave")
                                         dialog.Close()
                                     End Sub)
            ' The script runs in separate processes that may finish after the dialogs close, so
            ' the test waits until both lines exist before comparing them in order.
            Assert.True(ScratchAlbeVo.WaitFor(Function() File.Exists(opened) AndAlso File.ReadAllLines(opened).Length = 2))
            Assert.Equal({"http://localhost/ab", "http://localhost/c"}, File.ReadAllLines(opened))
        Finally
            ' PATH is restored and the folder removed even when an assertion fails, so later tests
            ' never find the fake explorer.
            Environment.SetEnvironmentVariable("PATH", searchPath)
            Directory.Delete(bin, True)
        End Try
    End Sub
End Class
