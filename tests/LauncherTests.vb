' Form1Tests sets Environment.OSVersion, which Mono's Process reads too, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LauncherTests
    <Fact>
    Public Sub RunStartsNothingHereAndEnds()
        ' Runs the built assembly as its own mono process, with the path quoted so spaces survive,
        ' and captures both output streams for checking after it ends.
        Dim start As New ProcessStartInfo("mono", """" & GetType(Form1).Assembly.Location & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using run As Process = Process.Start(start)
            Dim ended As Boolean = run.WaitForExit(60000)
            ' On a timeout of 60000 ms the child is killed so it does not outlive the test; the
            ' assertion then fails.
            If Not ended Then run.Kill()
            Assert.True(ended)
            ' Mono's X11 keyboard set-up prints this line at random, whatever the program does.
            Dim output As String = run.StandardOutput.ReadToEnd() & run.StandardError.ReadToEnd()
            ' Any output other than the known X11 line fails the test.
            Assert.Equal("", output.Replace("Could not set X locale modifiers" & vbLf, ""))
            Assert.Equal(0, run.ExitCode)
        End Using
    End Sub
End Class

Public Class Form1Tests
    ''' <summary>
    ''' WithOS writes a chosen OperatingSystem into this private static field so that OSVersion
    ''' reports it.
    ''' </summary>
    Private Shared ReadOnly CachedOS As FieldInfo = GetType(Environment).GetField("os", BindingFlags.NonPublic Or BindingFlags.Static)

    Private Shared Function WithOS(Of T)(platform As PlatformID, version As String, ask As Func(Of T)) As T
        ' The real value is saved first, and Finally restores it even if ask throws, so later
        ' tests see the host OS again.
        Dim saved As Object = CachedOS.GetValue(Nothing)
        CachedOS.SetValue(Nothing, New OperatingSystem(platform, New Version(version)))
        Try
            Return ask()
        Finally
            CachedOS.SetValue(Nothing, saved)
        End Try
    End Function

    <Fact>
    Public Sub IsPlatformX64AsksTheNativeProcessor()
        ' The expected value comes from the host, so the result depends on the machine that runs
        ' the test.
        Assert.Equal(RuntimeInformation.OSArchitecture = Architecture.X64, Form1.IsPlatformX64())
    End Sub

    <Fact>
    Public Sub IsPlatformX64IsFalseBeforeWindowsXP()
        Assert.False(WithOS(PlatformID.Win32NT, "5.0", AddressOf Form1.IsPlatformX64))
    End Sub

    <Theory>
    <InlineData(PlatformID.Win32NT, "6.0", "Windows Vista")>
    <InlineData(PlatformID.Win32NT, "6.1", "Windows 7")>
    <InlineData(PlatformID.Win32NT, "5.1", "WinXP")>
    <InlineData(PlatformID.Win32NT, "6.2", Nothing)>
    <InlineData(PlatformID.Win32Windows, "4.10", "Win98")>
    Public Sub GetOSVersionNamesWindows(platform As PlatformID, version As String, expected As String)
        Using form As New Form1()
            Assert.Equal(expected, WithOS(platform, version, AddressOf form.GetOSVersion))
        End Using
    End Sub

    <Fact>
    Public Sub GetOSVersionIsNothingHere()
        Using form As New Form1()
            ' Without WithOS, the host's real OS is read, and it is expected to have no name.
            Assert.Null(form.GetOSVersion())
        End Using
    End Sub
End Class
