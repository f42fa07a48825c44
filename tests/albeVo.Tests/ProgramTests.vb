''' <summary>albeVo.exe run as a process from a scratch folder: shared/JOBS.md jobs 1 to 6.</summary>
Public Class ProgramTests
    ''' <summary>
    ''' The main window's title, used to find that window and check whether it is shown.
    ''' </summary>
    Private Const Title As String = "albeVo Ver1.44"
    ''' <summary>
    ''' The ini the program writes into the scratch folder, with the sections Patient.Info, Doctor
    ''' and Screen; the tests read it back through albeVo.Ini.
    ''' </summary>
    Private Const PatientIni As String = "カルテ番号.ini"

    <Fact>
    Public Sub EndArgumentExitsAtOnce()
        Using albeVo As New ScratchAlbeVo()
            Dim program As Process = albeVo.Start("end")
            ' The program is expected to exit by itself with code 0, within 20 seconds.
            Assert.True(program.WaitForExit(20000))
            Assert.Equal(0, program.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub PollerStatusFollowsTheSystembarFilesUntilASecondEnd()
        Using albeVo As New ScratchAlbeVo()
            Dim client As String = Path.Combine(albeVo.Folder, "client.mdb")
            Dim server As String = Path.Combine(albeVo.Folder, "server.mdb")
            ' The server list has terminal numbers 1 and 3, leaving a gap at 2.
            albeVo.Sqlite("server.mdb", "CREATE TABLE [医師リスト] (端末番号 INTEGER, 医師名 TEXT); INSERT INTO [医師リスト] VALUES (1, '山田'), (3, '佐藤');")
            ' Builds inistate with a dt and an st column for each of the 18 names, plus cnt: 37
            ' untyped columns, which SQLite accepts.
            albeVo.Sqlite("debug.mdb", "CREATE TABLE inistate (" & String.Join(",", {"dt", "st"}.SelectMany(
                Function(prefix) {"Update", "Status", "KarteNo", "KarteNoBranch", "Branch", "Name", "Kana", "Sex", "Birth", "Age",
                                  "JDate", "JCode", "Postal", "Address", "Address1", "Address2", "Tel", "Job"}.Select(Function(column) prefix & column))) & ",cnt);")
            ' A doctor list from an earlier run, with a terminal number that the list no longer has.
            albeVo.WriteText(PatientIni, "[Doctor]" & vbCrLf & "2=old" & vbCrLf)
            ' With no argument, the program runs as the poller; status re-reads the ini on every
            ' call.
            Dim poller As Process = albeVo.Start()
            Dim status As Func(Of String) = Function() albeVo.Ini(PatientIni, "Patient.Info", "Status")

            ' [Screen] is written after Status in each tick.
            Assert.True(ScratchAlbeVo.WaitFor(Function() status() = "4" AndAlso albeVo.Ini(PatientIni, "Screen", "height") <> ""), "no lorrevexSystembar.ini")
            ' xdotool prints the display size as "width height", and the poller is expected to
            ' write the same two numbers.
            Dim screen As String() = ScratchAlbeVo.Run("xdotool", "getdisplaygeometry").Trim().Split(" "c)
            Assert.Equal(screen(0), albeVo.Ini(PatientIni, "Screen", "width"))
            Assert.Equal(screen(1), albeVo.Ini(PatientIni, "Screen", "height"))
            Assert.NotEqual("", albeVo.Ini(PatientIni, "Patient.Info", "Update"))
            Assert.Equal("0", albeVo.Ini(PatientIni, "Doctor", "Select"))
            Assert.Contains("起動", albeVo.ReadText("albeVoLog.txt", Encoding.GetEncoding("shift_jis")))

            ' With no lorrevexSystembar.ini yet, the doctor entry from the earlier run is left as
            ' it was.
            Assert.Equal("old", albeVo.Ini(PatientIni, "Doctor", "2"))

            ' An empty file that exists is enough for the status the test expects when ClientDB is
            ' free.
            File.WriteAllText(client, "")
            albeVo.WriteText("lorrevexSystembar.ini", "[System]" & vbCrLf & "ClientDB=" & client & vbCrLf & "ServerDB=" & server & vbCrLf)
            Assert.True(ScratchAlbeVo.WaitFor(Function() status() = "2"), "ClientDB free")
            ' The keys that are not in the list go last, and terminal numbers are keys, not positions.
            Assert.True(ScratchAlbeVo.WaitFor(Function() albeVo.Ini(PatientIni, "Doctor", "2") = ""), "doctor list")
            Assert.Equal("山田", albeVo.Ini(PatientIni, "Doctor", "1"))
            Assert.Equal("佐藤", albeVo.Ini(PatientIni, "Doctor", "3"))
            Assert.Equal("0", albeVo.Ini(PatientIni, "Doctor", "Select"))

            ' ClientDB now names a file that does not exist.
            albeVo.WriteText("lorrevexSystembar.ini", "[System]" & vbCrLf & "ClientDB=" & client & ".gone" & vbCrLf & "ServerDB=" & server & vbCrLf)
            Assert.True(ScratchAlbeVo.WaitFor(Function() status() = "21"), "ClientDB not opened, no access process")

            ' A copy of sleep named msaccess keeps a process of that name running for 60 seconds,
            ' so the status should move from 21 to 24.
            File.Copy("/bin/sleep", Path.Combine(albeVo.Folder, "msaccess"))
            albeVo.StartProgram("./msaccess 60")
            Assert.True(ScratchAlbeVo.WaitFor(Function() status() = "24"), "access process, no running object")

            ' The poller must still be running here, so that its exit can be credited to the
            ' second "end" launch.
            Assert.False(poller.HasExited)
            albeVo.Start("end")
            Assert.True(poller.WaitForExit(20000))
            ' One change-log row for each status written, and no error logged on good files.
            Assert.Equal("4 2 21 24", albeVo.Sqlite("debug.mdb", "SELECT group_concat(dtStatus, ' ') FROM inistate;").Trim())
            ' The log should hold only the start line: a timestamp of digits, slashes, colons and
            ' spaces, then a comma and 起動.
            Assert.Matches("^[0-9/: ]+,起動\s*$", albeVo.ReadText("albeVoLog.txt", Encoding.GetEncoding("shift_jis")))
        End Using
    End Sub

    <Fact>
    Public Sub TrayIconShowsTheHiddenPollerAndHideHidesIt()
        Using albeVo As New ScratchAlbeVo()
            ' trayer gives the X session a tray panel, where the program's notify icon can dock;
            ' the test waits until a window named panel exists.
            albeVo.StartProgram("trayer --edge top --align right --widthtype pixel --width 200 --height 32")
            Assert.True(ScratchAlbeVo.WaitFor(Function() ScratchAlbeVo.Window("panel") <> ""))
            albeVo.Start()
            ' Lists the panel's child windows and takes the id, the first field, of the first line
            ' containing "24x"; the result is Nothing until the icon has docked.
            Dim icon As Func(Of String) =
                Function() ScratchAlbeVo.Run("xwininfo", "-children -id " & ScratchAlbeVo.Window("panel")).
                    Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
                    Where(Function(line) line.Contains("24x")).Select(Function(line) line.Trim().Split(" "c)(0)).FirstOrDefault()
            Assert.True(ScratchAlbeVo.WaitFor(Function() albeVo.Ini(PatientIni, "Patient.Info", "Status") <> "" AndAlso icon() IsNot Nothing))
            ' The poller starts hidden, and only a click on the tray icon should show it.
            Assert.False(ScratchAlbeVo.IsShown(Title))

            Assert.True(ScratchAlbeVo.ClickUntil(icon, Function() ScratchAlbeVo.IsShown(Title)))
            ' The button titled 非表示 is expected to hide the main window again.
            Assert.True(ScratchAlbeVo.ClickUntil(Function() ScratchAlbeVo.Window("非表示"), Function() Not ScratchAlbeVo.IsShown(Title)))
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub OpenWithChartCommandExplainsAndCloses(clientFileExists As Boolean)
        Using albeVo As New ScratchAlbeVo()
            ' The Theory runs once without ClientDB and once with an existing empty client.mdb; in
            ' both cases 101 should lead to a message box and then to the form's exit.
            If clientFileExists Then
                Dim client As String = Path.Combine(albeVo.Folder, "client.mdb")
                File.WriteAllText(client, "")
                albeVo.WriteText("lorrevexSystembar.ini", "[System]" & vbCrLf & "ClientDB=" & client & vbCrLf)
            End If
            Dim form As Process = albeVo.Start("101")
            Assert.True(ScratchAlbeVo.WaitFor(Function() ScratchAlbeVo.IsShown("開く")))
            Assert.True(ScratchAlbeVo.ClickUntil(Function() ScratchAlbeVo.Window("開く"), Function() ScratchAlbeVo.IsShown("OK")), "message box")
            Assert.True(ScratchAlbeVo.ClickUntil(Function() ScratchAlbeVo.Window("OK"), Function() form.HasExited))
        End Using
    End Sub

    <Fact>
    Public Sub OpenWithOtherTextDoesNothing()
        Using albeVo As New ScratchAlbeVo()
            Dim form As Process = albeVo.Start("999")
            Assert.True(ScratchAlbeVo.WaitFor(Function() ScratchAlbeVo.IsShown("開く")))
            ' The pauses give the click time to be handled and any message box time to appear, so
            ' that its absence means something.
            Threading.Thread.Sleep(1500)
            ScratchAlbeVo.Run("xdotool", "mousemove --window " & ScratchAlbeVo.Window("開く") & " 5 5 click 1")
            Threading.Thread.Sleep(1500)
            Assert.False(ScratchAlbeVo.IsShown("OK"))
            Assert.True(ScratchAlbeVo.IsShown(Title))
        End Using
    End Sub

    <Fact>
    Public Sub PlacementIsSavedOnCloseAndAppliedAtStart()
        Using albeVo As New ScratchAlbeVo()
            Dim form As Process = albeVo.Start("999")
            Assert.True(ScratchAlbeVo.WaitFor(Function() ScratchAlbeVo.IsShown(Title)))
            ' A second launch with "end" is expected to close the running form, which saves its
            ' placement on the way out.
            albeVo.Start("end")
            Assert.True(form.WaitForExit(20000))
            For Each key As String In {"WinLeft", "WinTop", "WinWidth", "WinHeight"}
                Assert.NotEqual("", albeVo.Ini("albeVoWin.ini", "Window", key))
            Next
            Assert.Equal("0", albeVo.Ini("albeVoWin.ini", "Window", "WindowState"))

            ' A known placement is written, and the next start should put the window at 300,200.
            albeVo.WriteText("albeVoWin.ini", "[Window]" & vbCrLf & "WinLeft=300" & vbCrLf & "WinTop=200" & vbCrLf &
                             "WinWidth=400" & vbCrLf & "WinHeight=250" & vbCrLf & "WindowState=0" & vbCrLf)
            albeVo.Start("999")
            Assert.True(ScratchAlbeVo.WaitFor(Function() ScratchAlbeVo.IsShown(Title)))
            Assert.Contains("Position: 300,200", ScratchAlbeVo.Run("xdotool", "getwindowgeometry " & ScratchAlbeVo.Window(Title)))
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickOnDotShowsButton1WhichNeedsTheAccessApplication()
        Using albeVo As New ScratchAlbeVo()
            albeVo.Start("999")
            Assert.True(ScratchAlbeVo.WaitFor(Function() ScratchAlbeVo.IsShown(".")))
            Assert.False(ScratchAlbeVo.IsShown("Button1"))
            ' The trailing 2 is passed to ClickUntil for the double click that the test expects to
            ' reveal Button1.
            Assert.True(ScratchAlbeVo.ClickUntil(Function() ScratchAlbeVo.Window("."), Function() ScratchAlbeVo.IsShown("Button1"), 2))
            ' No running object holds ClientDB here, so Button1 finds no Access application to read.
            Assert.True(ScratchAlbeVo.ClickUntil(Function() ScratchAlbeVo.Window("Button1"), Function() albeVo.Output.Contains("Button1_Click")))
        End Using
    End Sub
End Class
