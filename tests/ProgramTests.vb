' Runs the built program as a user does: a copy of the exe in a temp folder, its own HOME, under
' Mono with MONO_IOMAP=all on the display that the test command gives, its dialog driven by
' xdotool. The tests share that display, so they stay in this one class and run one at a time.
Public Class ProgramTests
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly App As String = Path.Combine(Folder, "app")
    Private ReadOnly Home As String = Path.Combine(Folder, "home")

    Public Sub New()
        Directory.CreateDirectory(App)
        File.Copy(Path.Combine(AppContext.BaseDirectory, "GetDirectoryFileNames.exe"),
                  Path.Combine(App, "GetDirectoryFileNames.exe"))
        File.WriteAllText(Path.Combine(Folder, "a.dwg"), "")
        File.WriteAllText(Path.Combine(Folder, "c.dxf"), "")
    End Sub

    Private Function Xdotool(ParamArray args() As String) As Integer
        Using tool = Process.Start("xdotool", args)
            If Not tool.WaitForExit(30000) Then tool.Kill()
            tool.WaitForExit()
            Return tool.ExitCode
        End Using
    End Function

    ' A window that closes while search reads it ends xdotool with an X error: search again.
    Private Sub WaitFor(name As String)
        For tries = 1 To 3
            If Xdotool("search", "--sync", "--name", name) = 0 Then Return
        Next
        Assert.Fail(name & " did not appear")
    End Sub

    ' Starts the program, waits for its dialog, sends the keys and returns the exit code.
    Private Function Run(text As String, ParamArray keys() As String) As Integer
        Dim start As New ProcessStartInfo("mono", Path.Combine(App, "GetDirectoryFileNames.exe"))
        start.Environment("HOME") = Home
        start.Environment("MONO_IOMAP") = "all"
        Using program = Process.Start(start)
            Try
                WaitFor("Select File")
                Thread.Sleep(1000)
                If keys.Length > 0 Then Xdotool({"key"}.Concat(keys).ToArray())
                If text <> "" Then Xdotool("type", text) : Xdotool("key", "Return")
                If Directory.Exists(Path.Combine(App, "GetDirectoryFileNames.txt")) Then
                    WaitFor("^ERROR$")
                    Thread.Sleep(500)
                    Xdotool("key", "Return")
                End If
                Assert.True(program.WaitForExit(30000))
                Return program.ExitCode
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Function

    Private Function Written() As String()
        Return File.ReadAllLines(Path.Combine(App, "GetDirectoryFileNames.txt"))
    End Function

    Private Function Pick(name As String) As String
        Return """" & Path.Combine(Folder, name) & """"
    End Function

    <Fact>
    Public Sub PickFilesWritesCountAndPaths()
        Assert.Equal(0, Run(Pick("a.dwg") & " " & Pick("c.dxf")))
        Assert.Equal({"0 2", Path.Combine(Folder, "a.dwg"), Path.Combine(Folder, "c.dxf")}, Written())
    End Sub

    <Fact>
    Public Sub CancelWritesCancelHeader()
        Assert.Equal(0, Run("", "Escape"))
        Assert.Equal({"-1 0"}, Written())
    End Sub

    <Fact>
    Public Sub NextRunOpensInSavedFolderWithSavedFilter()
        Assert.Equal(0, Run(Pick("a.dwg"), "Tab", "Down", "shift+Tab"))
        File.Delete(Path.Combine(Home, ".mono", "mwf_config"))
        Assert.Equal(0, Run("c.dxf"))
        Assert.Equal({"0 1", Path.Combine(Folder, "c.dxf")}, Written())
        Dim saved = XElement.Load(Directory.GetFiles(Home, "values.xml", SearchOption.AllDirectories).Single())
        Assert.Equal("2", saved.Elements().Single(Function(v) v.@name = "FilterIndex").Value)
    End Sub

    ' OK and cancel each catch their own write error.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub WriteErrorShowsMessageBox(picking As Boolean)
        Directory.CreateDirectory(Path.Combine(App, "GetDirectoryFileNames.txt"))
        Assert.Equal(0, If(picking, Run(Pick("a.dwg")), Run("", "Escape")))
    End Sub
End Class
