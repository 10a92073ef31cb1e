' Lets the program stand in for the phone's redial and speed-dial programs, so that headset button
' presses reach a running PowerRadio process, and also works as a command-line remote control.
' Main picks a role from the name of the running executable. Under its own name with no arguments,
' it shows a settings form whose checkboxes swap copies of itself in and out for the dialer
' programs. The dialer names and command-line arguments become a PRcontrol code. SendEvent writes
' that code to PowerRadio's message queue, or launches the backed-up original dialer when
' PowerRadio is not running.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.IO

Friend Module ButtonHandler
    ''' <summary>
    ''' Native message-queue calls. SendEvent opens a queue that another process owns, using that
    ''' process's handle and a queue handle read from the registry, then writes one message to it.
    ''' </summary>
    Public Declare Function OpenMsgQueue Lib "coredll.dll" (ByVal hSrcProc As UInt32, ByVal hMsgQ As Integer, ByRef lpOptions As MSGQUEUEOPTIONS) As Integer
    Public Declare Function WriteMsgQueue Lib "coredll.dll" (ByVal hMsgQ As Integer, ByVal lpBuffer As Byte(), ByVal cbDataSize As Integer, ByVal dwTimeout As Integer, ByVal dwFlags As Integer) As Integer
    Public Declare Function GetLastError Lib "coredll.dll" () As Integer
    ''' <summary>
    ''' Laid out sequentially so the five Integer fields reach the native call in declaration order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure MSGQUEUEOPTIONS
        Public dwSize As Integer
        Public dwFlags As Integer
        Public dwMaxMessages As Integer
        Public cbMaxMessage As Integer
        Public bReadAccess As Integer
        ''' <summary>
        ''' Must run before the struct is passed, because dwSize is taken from the struct itself:
        ''' five 4-byte Integers give 20. bReadAccess 0 opens the queue for writing, and messages
        ''' are capped at 100 bytes.
        ''' </summary>
        Public Sub Initialize()
            dwSize = Marshal.SizeOf(Me)
            dwFlags = 0
            dwMaxMessages = 0
            cbMaxMessage = 100
            bReadAccess = 0
        End Sub
    End Structure
    ''' <summary>
    ''' Holds the queue handle for a single SendEvent call only; it is opened and closed within the
    ''' same call.
    ''' </summary>
    Private m_hQueue As Integer
    ' redirect constants
    Const REDIAL As String = "\Windows\Redial.exe"
    ''' <summary>
    ''' Each _BH name holds the backed-up original of the dialer it shadows. A zero-length _BH file
    ''' is a placeholder meaning no original existed. The restore code and SendEvent both check
    ''' Length &gt; 0 before using it.
    ''' </summary>
    Const REDIAL_BH As String = "\Windows\Redial_BH.exe"
    Const SDDIALER As String = "\Windows\SDDialer.exe"
    Const SDDIALER_BH As String = "\Windows\SDDialer_BH.exe"

    ''' <summary>
    ''' When run as Redial.exe or SDDialer.exe, the file name alone selects the event. This is why
    ''' enabling a checkbox copies this executable over those paths.
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        Dim BHevent As Integer
        Dim path As String = System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName
        ' Slashes are normalised to backslashes, so the last split element is the bare file name,
        ' e.g. "\Windows\Redial.exe" gives "Redial.exe".
        Dim fname_s As String() = Split(Replace(path, "/", "\"), "\")
        Dim fname As String = fname_s(fname_s.Length - 1)
        ' PRcontrol.none is left in place for the settings-form path and for any unrecognised file
        ' name. SendEvent has no case for it, so the final call does nothing.
        BHevent = PRcontrol.none
        Select Case UCase(fname)
            Case "HEADSETBUTTONHANDLER.EXE", "PRCONTROL.EXE"
                If args.Length = 0 Then
                    ' with no args start GUI
                    ' get real screen width
                    Dim _W As Integer
                    Dim ScaleFactor As Double
                    _W = Screen.PrimaryScreen.Bounds.Width
                    ' Positions are designed for a 480-pixel-wide screen: a 240-wide screen gives
                    ' 0.5, placing the form at (50, 200).
                    ScaleFactor = _W / 480
                    Dim ver_s As String, ver As String
                    ver_s = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
                    Dim arr As String(), arr2 As String()
                    arr = Split(ver_s, ",")
                    arr2 = Split(arr(1), "=")
                    ver = arr2(1)
                    Dim f As Form = New Form
                    f.SuspendLayout()
                    With f
                        .AutoScaleDimensions = New System.Drawing.SizeF(192, 192)
                        .AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
                        .Text = "HeadsetButtonHandler"
                        .Location = New Point(CInt(100 * ScaleFactor), CInt(400 * ScaleFactor))
                        .Size = New Size(300, 240)
                        .FormBorderStyle = Windows.Forms.FormBorderStyle.None
                        .BackColor = Color.Black
                        Dim l As New Label
                        l.Font = New Font("Tahoma", 8, FontStyle.Bold)
                        l.Text = "Power Radio" & vbCrLf & "Headset Button Handler"
                        l.Location = New Point(4, 4)
                        l.Size = New Size(290, 60)
                        l.TextAlign = ContentAlignment.TopCenter
                        l.BackColor = Color.White
                        .Controls.Add(l)

                        l = New Label
                        l.Font = New Font("Tahoma", 7, FontStyle.Regular)
                        l.Text = "choose events to capture"
                        l.Location = New Point(5, 70)
                        l.Size = New Size(290, 30)
                        l.TextAlign = ContentAlignment.TopCenter
                        l.BackColor = Color.White
                        .Controls.Add(l)

                        Dim cbDbl As New CheckBox
                        With cbDbl
                            .Location = New Point(40, 100)
                            .Font = New Font("Tahoma", 7, FontStyle.Regular)
                            .Size = New Size(150, 40)
                            .Text = "double press"
                            ' A checkbox starts ticked exactly when a backup file exists, since
                            ' that backup is the only record that the dialer has been replaced.
                            .Checked = File.Exists(REDIAL_BH)
                            .BackColor = Color.White
                        End With
                        .Controls.Add(cbDbl)

                        Dim btnDbl As New Button
                        btnDbl.Text = "Test"
                        btnDbl.Font = New Font("Tahoma", 7, FontStyle.Regular)
                        With btnDbl
                            .Location = New Point(200, 104)
                            .Size = New Size(70, 30)
                        End With
                        .Controls.Add(btnDbl)

                        ' The Test buttons send the same events the replaced dialers would, so
                        ' capture can be tried from the form.
                        AddHandler btnDbl.Click, AddressOf dbltest_click


                        Dim cbLng As New CheckBox
                        With cbLng
                            .Location = New Point(40, 140)
                            .Font = New Font("Tahoma", 7, FontStyle.Regular)
                            .Size = New Size(150, 40)
                            .Text = "long press"
                            .Checked = File.Exists(SDDIALER_BH)
                            .BackColor = Color.White
                        End With
                        .Controls.Add(cbLng)

                        Dim btnLng As New Button
                        btnLng.Text = "Test"
                        btnLng.Font = New Font("Tahoma", 7, FontStyle.Regular)
                        With btnLng
                            .Location = New Point(200, 144)
                            .Size = New Size(70, 30)
                        End With
                        .Controls.Add(btnLng)

                        AddHandler btnLng.Click, AddressOf lngtest_click


                        l = New Label
                        l.Font = New Font("Tahoma", 6, FontStyle.Regular)
                        l.Text = "v" & ver
                        l.Location = New Point(220, 204)
                        l.Size = New Size(70, 20)
                        l.TextAlign = ContentAlignment.TopRight
                        l.BackColor = Color.White
                        .Controls.Add(l)

                        Dim btn As New Button
                        btn.Text = "Ok"
                        btn.Location = New Point(110, 190)
                        btn.Size = New Size(80, 35)
                        AddHandler btn.Click, AddressOf Ok_click
                        .Controls.Add(btn)

                        ' A white label 8 pixels smaller than the form, pushed behind the other
                        ' controls, leaves a 4-pixel black border around a white panel.
                        Dim l2 As New Label
                        l2.BackColor = Color.White
                        l2.Size = New Size(f.Width - 8, f.Height - 8)
                        l2.Location = New Point(4, 4)

                        .Controls.Add(l2)
                        l2.SendToBack()

                        .ResumeLayout(False)
                        .Show()
                        ' Acts as a modal loop. Ok_click hides the form, which ends the loop, and
                        ' only then are the checkbox states applied to the files.
                        While f.Visible
                            Application.DoEvents()
                        End While


                        ' adjust file-names
                        Dim fi As FileInfo
                        ' This runs when the box is now unticked but a backup exists. It clears
                        ' attributes and deletes the current Redial.exe (which should be this
                        ' program), unless it carries the Device attribute.
                        If File.Exists(REDIAL_BH) And Not cbDbl.Checked Then
                            If File.Exists(REDIAL) Then
                                fi = New FileInfo(REDIAL)
                                fi.Attributes = FileAttributes.Normal
                                If (fi.Attributes And FileAttributes.Device) = 0 Then
                                    File.Delete(REDIAL)
                                End If
                            End If
                            ' With Redial.exe gone, a non-empty backup is renamed back into place.
                            ' An empty placeholder is just deleted, leaving no Redial.exe, as
                            ' before the swap.
                            If Not File.Exists(REDIAL) Then
                                If File.Exists(REDIAL_BH) Then
                                    fi = New FileInfo(REDIAL_BH)
                                    If fi.Length > 0 Then
                                        File.Move(REDIAL_BH, REDIAL)
                                    Else
                                        File.Delete(REDIAL_BH)
                                    End If
                                End If
                            Else
                                ' If Redial.exe could not be removed, the backup is discarded so
                                ' the checkbox reads unticked next time.
                                fi = New FileInfo(REDIAL_BH)
                                fi.Attributes = FileAttributes.Normal
                                File.Delete(REDIAL_BH)
                            End If
                        End If

                        ' Runs after the restore block and tests the file state that block left
                        ' behind. An unticked box never reaches here, and a ticked box with an
                        ' existing backup means nothing changes.
                        If Not File.Exists(REDIAL_BH) And cbDbl.Checked Then
                            ' we have to replace redial
                            If File.Exists(REDIAL_BH) Then
                                fi = New FileInfo(REDIAL_BH)
                                fi.Attributes = FileAttributes.Normal
                                File.Delete(REDIAL_BH)
                            End If
                            ' Saves the original, or writes an empty placeholder when there was
                            ' none, so that a later restore knows whether to move it back.
                            If File.Exists(REDIAL) Then
                                File.Copy(REDIAL, REDIAL_BH)
                            Else
                                Dim wtr As StreamWriter = New StreamWriter(REDIAL_BH)
                                wtr.Close()
                            End If
                            If File.Exists(REDIAL) Then
                                fi = New FileInfo(REDIAL)
                                fi.Attributes = FileAttributes.Normal
                                If (fi.Attributes And FileAttributes.Device) = 0 Then
                                    File.Delete(REDIAL)
                                End If
                            End If
                            ' Overwrites Redial.exe with this executable. Main will later
                            ' recognise that file name and send HeadsetButtonDouble.
                            File.Copy(path, REDIAL, True)
                        End If
                        ' Same restore sequence as for Redial, applied to the long-press program
                        ' and its backup.
                        If File.Exists(SDDIALER_BH) And Not cbLng.Checked Then
                            ' here we should restore original 
                            If File.Exists(SDDIALER) Then
                                fi = New FileInfo(SDDIALER)
                                fi.Attributes = FileAttributes.Normal
                                If (fi.Attributes And FileAttributes.Device) = 0 Then
                                    File.Delete(SDDIALER)
                                End If
                            End If
                            If Not File.Exists(SDDIALER) Then
                                If File.Exists(SDDIALER_BH) Then
                                    fi = New FileInfo(SDDIALER_BH)
                                    If fi.Length > 0 Then
                                        File.Move(SDDIALER_BH, SDDIALER)
                                    Else
                                        File.Delete(SDDIALER_BH)
                                    End If
                                End If
                            Else
                                fi = New FileInfo(SDDIALER_BH)
                                fi.Attributes = FileAttributes.Normal
                                File.Delete(SDDIALER_BH)
                            End If
                        End If
                        ' Same replacement sequence as for Redial: back up or write a placeholder,
                        ' remove the original, then copy this executable in its place.
                        If Not File.Exists(SDDIALER_BH) And cbLng.Checked Then
                            ' we have to replace sddialer
                            If File.Exists(SDDIALER_BH) Then
                                fi = New FileInfo(SDDIALER_BH)
                                fi.Attributes = FileAttributes.Normal
                                File.Delete(SDDIALER_BH)
                            End If
                            If File.Exists(SDDIALER) Then
                                File.Copy(SDDIALER, SDDIALER_BH)
                            Else
                                Dim wtr As StreamWriter = New StreamWriter(SDDIALER_BH)
                                wtr.Close()
                            End If
                            If File.Exists(SDDIALER) Then
                                fi = New FileInfo(SDDIALER)
                                fi.Attributes = FileAttributes.Normal
                                If (fi.Attributes And FileAttributes.Device) = 0 Then
                                    File.Delete(SDDIALER)
                                End If
                            End If
                            File.Copy(path, SDDIALER, True)
                        End If

                        ' The form is disposed only after both checkboxes have been read for the
                        ' file changes above.
                        f.Dispose()
                    End With

                Else
                    ' with args, remote control action
                    BHevent = PRcontrol.RemoteControl
                End If
            Case "REDIAL.EXE"
                ' here should be double press 
                BHevent = PRcontrol.HeadsetButtonDouble
            Case "SDDIALER.EXE"
                BHevent = PRcontrol.HeadsetButtonLong
        End Select
        ' Reached on every path. For the settings form BHevent is still none, so no event is sent.
        SendEvent(BHevent, args)

    End Sub

    ''' <summary>
    ''' The first match on the process name "POWERRADIO.EXE" wins. Without it, only the two button
    ''' events do anything: they launch the non-empty backup of the matching dialer.
    ''' </summary>
    Public Sub SendEvent(ByVal BHevent As Object, ByVal args() As Object)
        Dim phwnd As UInt32
        Dim ptlhp As ToolHelp.Process()
        Dim bFound As Boolean = False
        Select Case BHevent
            Case PRcontrol.HeadsetButtonDouble, PRcontrol.HeadsetButtonLong, PRcontrol.RemoteControl
                ptlhp = ToolHelp.Process.GetProcesses
                For Each p As ToolHelp.Process In ptlhp
                    If UCase(p.ProcessName) = "POWERRADIO.EXE" Then
                        phwnd = p.Handle
                        bFound = True
                        Exit For
                    End If
                Next p
                If bFound Then
                    Dim hMsgQ As Integer
                    ' PowerRadio is expected to publish its queue handle under this key. A missing
                    ' value reads as 0 and skips sending.
                    hMsgQ = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\PowerRadio", "hMsgQ", 0)
                    If hMsgQ Then
                        Dim opt As New MSGQUEUEOPTIONS
                        opt.Initialize()
                        opt.dwFlags = 1
                        ' The handle read from the registry belongs to PowerRadio, so it is opened
                        ' through PowerRadio's process handle to get one usable here. A zero
                        ' result means failure and nothing is sent.
                        m_hQueue = OpenMsgQueue(phwnd, hMsgQ, opt)
                        If m_hQueue Then
                            Dim pb As New PowerBroadcast(99)
                            pb.Message = 0
                            ' -1 marks "no code chosen yet". Only values of 0 or more are written.
                            pb.Flags = -1
                            Select Case BHevent
                                Case PRcontrol.HeadsetButtonDouble, PRcontrol.HeadsetButtonLong
                                    pb.Flags = BHevent
                                Case Else        ' Remote Control (string request)
                                    ' args(0) exists here because RemoteControl is only chosen
                                    ' when arguments were given. Test-button calls pass Nothing,
                                    ' but they never reach this branch.
                                    Select Case UCase(CStr(args(0)))
                                        Case "PRESET"
                                            ' Preset codes start after the last named code. Length
                                            ' is 21, so "PRESET 3" sends 24, while "PRESET"
                                            ' without a number sends nothing. An unknown word also
                                            ' leaves -1.
                                            If args.Length > 1 Then
                                                pb.Flags = PRcontrol.Length + CInt(args(1))
                                            End If
                                        Case "PRESETPREV"
                                            pb.Flags = PRcontrol.PresetPrev
                                        Case "PRESETNEXT"
                                            pb.Flags = PRcontrol.PresetNext
                                        Case "SEEKFWD"
                                            pb.Flags = PRcontrol.SeekFwd
                                        Case "SEEKREV"
                                            pb.Flags = PRcontrol.SeekRev
                                        Case "MUTE"
                                            pb.Flags = PRcontrol.Mute
                                        Case "UNMUTE"
                                            pb.Flags = PRcontrol.Unmute
                                        Case "MUTETOGGLE"
                                            pb.Flags = PRcontrol.MuteToggle
                                        Case "HEADSET"
                                            pb.Flags = PRcontrol.Headset
                                        Case "SPEAKER"
                                            pb.Flags = PRcontrol.Speaker
                                        Case "AUDIOPATHTOGGLE"
                                            pb.Flags = PRcontrol.AudioPathToggle
                                        Case "BLENDON"
                                            pb.Flags = PRcontrol.BlendOn
                                        Case "BLENDOFF"
                                            pb.Flags = PRcontrol.BlendOff
                                        Case "BLENDTOGGLE"
                                            pb.Flags = PRcontrol.BlendToggle
                                        Case "STEREO"
                                            pb.Flags = PRcontrol.Stereo
                                        Case "MONO"
                                            pb.Flags = PRcontrol.Mono
                                        Case "STEREOTOGGLE"
                                            pb.Flags = PRcontrol.StereoToggle
                                        Case "POWEROFF"
                                            pb.Flags = PRcontrol.PowerOff
                                    End Select
                            End Select
                            ' The code travels as WriteMsgQueue's dwFlags argument, with the
                            ' PowerBroadcast buffer as the payload. A timeout of 0 means the call
                            ' does not wait for queue space.
                            If pb.Flags >= 0 Then
                                ' succeeded to identify flag
                                WriteMsgQueue(m_hQueue, pb.Data, pb.Data.Length, 0, pb.Flags)
                            End If
                            ' The opened queue handle is closed after every attempt, whether or
                            ' not a message was written.
                            TPlatform.CloseHandle(New IntPtr(m_hQueue))
                        End If
                    End If
                Else
                    ' power radio is not running, so start the saved original program
                    ' i.e. Redial_BH.exe or SDDialer_BH.exe
                    Select Case BHevent
                        Case PRcontrol.HeadsetButtonDouble
                            If File.Exists(REDIAL_BH) Then
                                Dim fi As FileInfo = New FileInfo(REDIAL_BH)
                                ' An empty backup is the "no original" placeholder, so it is not
                                ' launched.
                                If fi.Length > 0 Then
                                    Process.Start(REDIAL_BH, "")
                                End If
                            End If
                        Case PRcontrol.HeadsetButtonLong
                            If File.Exists(SDDIALER_BH) Then
                                Dim fi As FileInfo = New FileInfo(SDDIALER_BH)
                                If fi.Length > 0 Then
                                    Process.Start(SDDIALER_BH, "")
                                End If
                            End If
                    End Select

                End If
        End Select
    End Sub

    ''' <summary>
    ''' The numeric values are what PowerRadio receives, so their order must not change. Length (21)
    ''' ends the named codes and is the base for preset numbers.
    ''' </summary>
    Public Enum PRcontrol
        none
        RemoteControl
        HeadsetButtonDouble
        HeadsetButtonLong
        PresetPrev
        PresetNext
        SeekFwd
        SeekRev
        Mute
        Unmute
        MuteToggle
        Headset
        Speaker
        AudioPathToggle
        BlendOn
        BlendOff
        BlendToggle
        Stereo
        Mono
        StereoToggle
        PowerOff
        Length
    End Enum
    ''' <summary>
    ''' Hiding the parent form ends the DoEvents loop in Main, which then applies the file changes.
    ''' </summary>
    Private Sub Ok_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim btn As Button = CType(sender, Button)
        btn.Parent.Visible = False
    End Sub


    ''' <summary>
    ''' Goes through the full SendEvent path. If PowerRadio is not running, this launches the
    ''' backed-up redial program.
    ''' </summary>
    Private Sub dbltest_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SendEvent(PRcontrol.HeadsetButtonDouble, Nothing)
    End Sub
    Private Sub lngtest_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SendEvent(PRcontrol.HeadsetButtonLong, Nothing)
    End Sub
End Module
