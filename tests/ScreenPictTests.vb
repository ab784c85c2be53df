' Runs ScreenPict as its users do, through stubs/screenpict, on the X display in $DISPLAY.
Public Class ScreenPictTests
    Implements IDisposable
    ''' <summary>
    ''' Four folder levels above the test output folder; the stub and ScreenCap are both found
    ''' relative to it.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' This is where ScreenPict writes when it gets no argument. Tests delete it first, so if it
    ''' exists afterwards this run wrote it.
    ''' </summary>
    Private Shared ReadOnly ScreenCap As String = Path.Combine(Root, "src/bin/Release/net48\Screen.cap")
    ''' <summary>
    ''' Each test instance gets its own random temp folder, which is the working directory of every
    ''' process started here.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Work, True)
    End Sub

    Private Function Start(program As String, ParamArray args As String()) As Process
        ' Each argument is wrapped in double quotes and joined with spaces, so an empty argument
        ' still arrives as one argument.
        Dim info As New ProcessStartInfo(program, String.Join(" ", Array.ConvertAll(args, Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.WorkingDirectory = Work
        Return Process.Start(info)
    End Function

    ' Runs ScreenPict with the given arguments; returns what it printed, after checking that it exited 0.
    Private Function ScreenPict(ParamArray args As String()) As String
        Using run = Start(Path.Combine(Root, "stubs/screenpict"), args)
            ' All output is read before WaitForExit, so the child cannot block on a full pipe.
            Dim output = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Assert.Equal(0, run.ExitCode)
            Return output
        End Using
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        ' Polls every 200 ms for up to 15 seconds, then checks once more so a timeout fails the
        ' test.
        Dim limit = Date.Now.AddSeconds(15)
        While Not condition() AndAlso Date.Now < limit
            Threading.Thread.Sleep(200)
        End While
        Assert.True(condition())
    End Sub

    Private Function TopWindows() As String
        ' Callers search this window tree for a quoted window name, such as "xclock".
        Using run = Start("xwininfo", "-root", "-tree")
            Return run.StandardOutput.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub CapturesTheScreenToTheNamedFile()
        Dim screen = Windows.Forms.Screen.PrimaryScreen.Bounds
        ' A red xclock covering the primary screen from 0,0 gives a known colour at pixel (10,10)
        ' of the capture.
        Using clock = Start("xclock", "-bg", "red", "-geometry", screen.Width & "x" & screen.Height & "+0+0")
            Try
                WaitFor(Function() TopWindows().Contains("""xclock"""))
                Threading.Thread.Sleep(500)
                Dim shot = Path.Combine(Work, "shot.jpg")
                ' Equal compares the whole output, so ScreenPict must print "ImageReady", a space
                ' and the path, with no trailing newline.
                Assert.Equal("ImageReady " & shot, ScreenPict(shot))
                Using image As New Bitmap(shot)
                    Assert.Equal(screen.Size, image.Size)
                    Dim corner = image.GetPixel(10, 10)
                    ' Loose thresholds still accept red after JPEG compression.
                    Assert.True(corner.R > 200 AndAlso corner.G < 60 AndAlso corner.B < 60, corner.ToString())
                End Using
            Finally
                clock.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CapturesTheScreenToScreenCapWithNoArgument()
        File.Delete(ScreenCap)
        Assert.Equal("ImageReady", ScreenPict())
        Using image As New Bitmap(ScreenCap)
            Assert.Equal(Windows.Forms.Screen.PrimaryScreen.Bounds.Size, image.Size)
        End Using
    End Sub

    <Fact>
    Public Sub OpensTheOnScreenKeyboard()
        ' Existing xvkbd ids are recorded so the cleanup kills only keyboards this test started.
        Dim before = Array.ConvertAll(Process.GetProcessesByName("xvkbd"), Function(p) p.Id)
        Assert.Equal("", ScreenPict("OSK"))
        Try
            WaitFor(Function() TopWindows().Contains("""xvkbd"""))
        Finally
            For Each keyboard In Process.GetProcessesByName("xvkbd")
                If Array.IndexOf(before, keyboard.Id) < 0 Then keyboard.Kill()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub RunsTheNamedProgram()
        Dim script = Path.Combine(Work, "script.sh"), mark = Path.Combine(Work, "ran")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch '" & mark & "'" & vbLf)
        Start("chmod", "+x", script).WaitForExit()
        ' "RUN" is joined directly to the path, with no separator.
        Assert.Equal("", ScreenPict("RUN" & script))
        ' ScreenPict may return before the script runs, so the test polls for the marker file.
        WaitFor(Function() File.Exists(mark))
    End Sub

    <Theory>
    <InlineData("missing/shot.jpg", "Error")>
    <InlineData("", "")>
    <InlineData("RUN/no/such/program", "Error")>
    Public Sub WritesNothingOnAMissingFolderAnEmptyArgumentOrAMissingProgram(argument As String, printed As String)
        File.Delete(ScreenCap)
        ' It prints "Error" for a missing folder or program, and nothing for an empty argument.
        Assert.Equal(printed, ScreenPict(argument))
        Assert.False(File.Exists(ScreenCap))
        Assert.Equal({"C:"}, Array.ConvertAll(Directory.GetFileSystemEntries(Work), AddressOf Path.GetFileName))
    End Sub
End Class
