<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A scratch copy of albeVo.exe's folder, with the program started from it as a process on the
''' X display of the test run. albeVo runs as a single instance, so the tests run one at a time.
''' </summary>
Friend NotInheritable Class ScratchAlbeVo
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "albeVo-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly started As New List(Of Process)

    Public Sub New()
        Dim programFolder As String = Path.GetDirectoryName(GetType(albeVo).Assembly.Location)
        Directory.CreateDirectory(Folder)
        For Each file As String In Directory.GetFiles(programFolder)
            IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
        Next
    End Sub

    ''' <summary>Starts albeVo.exe, or another program, with its output going to Output.</summary>
    Public Function Start(ParamArray args As String()) As Process
        Return StartProgram("mono albeVo.exe " & String.Join(" ", args))
    End Function

    Public Function StartProgram(commandLine As String) As Process
        Dim info As New ProcessStartInfo("/bin/sh", "-c ""exec " & commandLine & " >>output.txt 2>&1""") With {
            .WorkingDirectory = Folder, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim process As Process = Process.Start(info)
        started.Add(process)
        Return process
    End Function

    Public ReadOnly Property Output As String
        Get
            Return ReadText("output.txt", Encoding.UTF8)
        End Get
    End Property

    Public Function ReadText(fileName As String, encoding As Encoding) As String
        Dim file As String = Path.Combine(Folder, fileName)
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file, encoding), "")
    End Function

    Public Sub WriteText(fileName As String, text As String)
        IO.File.WriteAllText(Path.Combine(Folder, fileName), text)
    End Sub

    ''' <summary>Runs SQL with the sqlite3 command on a database of the folder and returns what it printed.</summary>
    Public Function Sqlite(database As String, sql As String) As String
        Return Run("sqlite3", """" & Path.Combine(Folder, database) & """ """ & sql & """")
    End Function

    ''' <summary>The value of a key in one of the program's INI files, or "" when it is not there.</summary>
    Public Function Ini(fileName As String, section As String, key As String) As String
        Return IniValue(ReadText(fileName, Encoding.UTF8), section, key)
    End Function

    Public Shared Function IniValue(text As String, section As String, key As String) As String
        Dim current As String = ""
        For Each line As String In text.Split({vbCrLf, vbLf}, StringSplitOptions.None)
            If line.StartsWith("[") Then
                current = line.Trim("["c, "]"c)
            ElseIf current = section AndAlso line.StartsWith(key & "=") Then
                Return line.Substring(key.Length + 1)
            End If
        Next
        Return ""
    End Function

    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If watch.Elapsed.TotalSeconds > seconds Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>Runs a command such as xdotool and returns what it printed.</summary>
    Public Shared Function Run(program As String, args As String) As String
        Dim info As New ProcessStartInfo(program, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using process As Process = Process.Start(info)
            Dim text As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>The X window whose name is the given text (a form's title or a control's text), or "".</summary>
    Public Shared Function Window(name As String, Optional onlyVisible As Boolean = False) As String
        For Each line As String In Run("xwininfo", "-root -tree").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts As String() = line.Trim().Split({" "c}, 2)
            If parts.Length = 2 AndAlso parts(1).StartsWith("""" & name & """:") AndAlso
               (Not onlyVisible OrElse Run("xwininfo", "-id " & parts(0)).Contains("IsViewable")) Then
                Return parts(0)
            End If
        Next
        Return ""
    End Function

    Public Shared Function IsShown(name As String) As Boolean
        Return Window(name, True) <> ""
    End Function

    ''' <summary>
    ''' Clicks a window until the condition holds: a click that comes while Mono is still setting
    ''' the window up is lost.
    ''' </summary>
    Public Shared Function ClickUntil(window As Func(Of String), condition As Func(Of Boolean), Optional times As Integer = 1) As Boolean
        Return WaitFor(Function()
                           Run("xdotool", "mousemove --window " & window() & " 5 5 click --repeat " & times & " --delay 80 1")
                           Return WaitFor(condition, 1)
                       End Function)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each process As Process In started
            If Not process.HasExited Then process.Kill()
            process.WaitForExit()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
