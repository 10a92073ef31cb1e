' The tests share the \Windows folder and the radio's registry value, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the programs as a user does: with Mono, from the test's build folder, the dialer copies
''' from \Windows (set up and removed here, found through MONO_IOMAP=all).
''' </summary>
Public Class Programs
    ''' <summary>
    ''' The build folder must hold HeadsetButtonHandler.exe and PowerRadio.exe; the children load
    ''' their assemblies and native libraries from here too.
    ''' </summary>
    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly Program As String = Path.Combine(Folder, "HeadsetButtonHandler.exe")
    Public Const Windows As String = "/Windows"

    Public Shared Function Start(ByVal exe As String, ByVal args As String) As Process
        ' The exe path is quoted so spaces survive; UseShellExecute must be False to redirect
        ' output and set the environment, and Radio reads that output.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & args)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("MONO_PATH") = Folder
        info.EnvironmentVariables("LD_LIBRARY_PATH") = Folder
        Return Process.Start(info)
    End Function

    Public Shared Sub Run(ByVal exe As String, Optional ByVal args As String = "")
        Using p As Process = Start(exe, args)
            ' A program that runs past 20 seconds or exits non-zero fails the test.
            Assert.True(p.WaitForExit(20000))
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>Installs the program under a dialer's name, as Ok does.</summary>
    Public Shared Function AsDialer(ByVal name As String) As String
        Directory.CreateDirectory(Windows)
        Dim file As String = Path.Combine(Windows, name)
        IO.File.Copy(Program, file, True)
        Return file
    End Function

    Public Shared Sub RemoveWindows()
        ' Each test class calls this after every test, so no installed dialer carries over to the
        ' next.
        If Directory.Exists(Windows) Then Directory.Delete(Windows, True)
    End Sub

    ''' <summary>Opens the settings window and runs the user's steps once it shows.</summary>
    Public Shared Sub Settings(ByVal steps As Action(Of Form))
        ' Tick fires on the UI thread once ButtonHandler.Main runs its message loop; stopping on
        ' the first tick runs the steps once, on the newest open form. Settings returns when Main
        ' does, and every caller's steps end by clicking Ok.
        Dim timer As New Timer()
        timer.Interval = 200
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   steps(Application.OpenForms(Application.OpenForms.Count - 1))
                               End Sub
        timer.Start()
        ButtonHandler.Main(New String() {})
        timer.Dispose()
    End Sub

    Public Shared Function Find(Of T As Control)(ByVal f As Form, ByVal text As String) As T
        ' Searches only the form's direct controls; First throws, failing the test, when none has
        ' that text.
        Return f.Controls.OfType(Of T)().First(Function(c) c.Text = text)
    End Function
End Class

''' <summary>The radio stand-in, running while a test class needs it.</summary>
Public Class Radio
    Implements IDisposable

    Private ReadOnly process As Process
    Private ReadOnly lines As New Concurrent.BlockingCollection(Of String)

    Public Sub New()
        process = Programs.Start(Path.Combine(Programs.Folder, "PowerRadio.exe"), "")
        AddHandler process.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then lines.Add(e.Data)
        process.BeginOutputReadLine()
        ' Waits for the listening line, so the queue handle is published before any test sends to
        ' it.
        Assert.StartsWith("PowerRadio: listening", NextLine())
    End Sub

    Public Function NextLine() As String
        Dim line As String = Nothing
        Assert.True(lines.TryTake(line, 20000), "the radio printed nothing")
        Return line
    End Function

    Public Function NextCode() As String
        Dim line As String = NextLine()
        ' A line ending in "code 24 (...)" gives "24", the text after "code " up to the next
        ' space.
        Return line.Substring(line.IndexOf("code ") + 5).Split(" "c)(0)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        process.Kill()
        process.WaitForExit()
    End Sub
End Class

''' <summary>
''' IClassFixture gives the class's tests one Radio, started before the first and stopped after the
''' last; its lines are read in order, so each test must take every code it causes.
''' </summary>
Public Class WithRadioRunning
    Implements IClassFixture(Of Radio), IDisposable

    Private ReadOnly radio As Radio

    Public Sub New(ByVal radio As Radio)
        Me.radio = radio
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Programs.RemoveWindows()
    End Sub

    <Fact>
    Public Sub RemoteCommandReachesRadioWithItsCode()
        Programs.Run(Programs.Program, "PRESET 3")
        Assert.Equal("24", radio.NextCode())
        ' Lower-case "mute" is accepted as well.
        Programs.Run(Programs.Program, "mute")
        Assert.Equal("8", radio.NextCode())
        ' BOGUS and a PRESET without a number must send nothing, or the next code read would not
        ' be POWEROFF's 20.
        Programs.Run(Programs.Program, "BOGUS")
        Programs.Run(Programs.Program, "PRESET")
        Programs.Run(Programs.Program, "POWEROFF")
        Assert.Equal("20", radio.NextCode())
    End Sub

    <Fact>
    Public Sub DialerCopiesSendDoubleAndLongPress()
        ' Copies named Redial.exe and SDDialer.exe send different codes, 2 and 3.
        Programs.Run(Programs.AsDialer("Redial.exe"))
        Assert.Equal("2", radio.NextCode())
        Programs.Run(Programs.AsDialer("SDDialer.exe"))
        Assert.Equal("3", radio.NextCode())
    End Sub

    <Fact>
    Public Sub TestButtonsSendPressesNow()
        Programs.Settings(Sub(f)
                              ' The two Test buttons are ordered top to bottom; clicking the lower
                              ' one first must send 3 then 2, the codes of the SDDialer and Redial
                              ' copies.
                              Dim tests = f.Controls.OfType(Of Button)().Where(Function(b) b.Text = "Test").OrderBy(Function(b) b.Top).ToArray()
                              tests(1).PerformClick()
                              tests(0).PerformClick()
                              Programs.Find(Of Button)(f, "Ok").PerformClick()
                          End Sub)
        Assert.Equal("3", radio.NextCode())
        Assert.Equal("2", radio.NextCode())
    End Sub
End Class

''' <summary>
''' No radio listens here, yet Run still needs exit code 0, so these tests check only the files in
''' /Windows.
''' </summary>
Public Class WithoutRadio
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Programs.RemoveWindows()
    End Sub

    <Fact>
    Public Sub PressStartsSavedOriginalOnlyWhenNotEmpty()
        Dim redial As String = Programs.AsDialer("Redial.exe")
        Dim original As String = Path.Combine(Programs.Windows, "Redial_BH.exe")
        Dim marker As String = Path.Combine(Programs.Windows, "original-ran")
        ' The saved original is a shell script that leaves a marker file; chmod makes it runnable.
        IO.File.WriteAllText(original, "#!/bin/sh" & vbLf & "touch " & marker & vbLf)
        Process.Start("chmod", "+x " & original).WaitForExit()

        Programs.Run(redial)
        Dim waited As Integer = 0
        ' The original is started without being waited for, so the marker is polled for up to ten
        ' seconds.
        While Not IO.File.Exists(marker) And waited < 10000
            Threading.Thread.Sleep(100)
            waited += 100
        End While
        Assert.True(IO.File.Exists(marker))

        IO.File.Delete(marker)
        ' An empty saved original must not be started; a second later no marker may exist.
        IO.File.WriteAllText(original, "")
        Programs.Run(redial)
        Threading.Thread.Sleep(1000)
        Assert.False(IO.File.Exists(marker))
    End Sub

    <Fact>
    Public Sub OkInstallsAndRestoresDialers()
        Directory.CreateDirectory(Programs.Windows)
        Dim redial As String = Path.Combine(Programs.Windows, "Redial.exe")
        Dim sddialer As String = Path.Combine(Programs.Windows, "SDDialer.exe")
        IO.File.WriteAllText(redial, "original redial")

        Programs.Settings(Sub(f)
                              Assert.False(Programs.Find(Of CheckBox)(f, "double press").Checked)
                              Programs.Find(Of CheckBox)(f, "double press").Checked = True
                              Programs.Find(Of CheckBox)(f, "long press").Checked = True
                              Programs.Find(Of Button)(f, "Ok").PerformClick()
                          End Sub)
        ' Ok copies the program over both dialers; the earlier Redial is kept as Redial_BH.exe
        ' and, with no SDDialer before, SDDialer_BH.exe is left empty, the case the press test
        ' treats as no original.
        Dim program As Byte() = IO.File.ReadAllBytes(Programs.Program)
        Assert.Equal(program, IO.File.ReadAllBytes(redial))
        Assert.Equal(program, IO.File.ReadAllBytes(sddialer))
        Assert.Equal("original redial", IO.File.ReadAllText(Path.Combine(Programs.Windows, "Redial_BH.exe")))
        Assert.Equal(0, New FileInfo(Path.Combine(Programs.Windows, "SDDialer_BH.exe")).Length)

        Programs.Settings(Sub(f)
                              Assert.True(Programs.Find(Of CheckBox)(f, "double press").Checked)
                              Programs.Find(Of CheckBox)(f, "double press").Checked = False
                              Programs.Find(Of CheckBox)(f, "long press").Checked = False
                              Programs.Find(Of Button)(f, "Ok").PerformClick()
                          End Sub)
        ' Unchecking restores Redial from its saved copy, removes SDDialer since its saved copy
        ' was empty, and leaves no _BH file.
        Assert.Equal("original redial", IO.File.ReadAllText(redial))
        Assert.False(IO.File.Exists(sddialer))
        Assert.Empty(Directory.GetFiles(Programs.Windows, "*_BH.exe"))
    End Sub
End Class
