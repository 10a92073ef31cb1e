' Stand-in for the device's ToolHelp process list: Process.GetProcesses reads the running
' processes from /proc. ProcessName is the program file's name, such as PowerRadio.exe (for a
' program run by Mono, the first argument that names an .exe file), and Handle is the process id.

Public Class Process
    Private ReadOnly name As String
    Private ReadOnly id As Integer

    Private Sub New(ByVal name As String, ByVal id As Integer)
        Me.name = name
        Me.id = id
    End Sub

    Public ReadOnly Property ProcessName() As String
        Get
            Return name
        End Get
    End Property

    Public ReadOnly Property Handle() As Integer
        Get
            Return id
        End Get
    End Property

    Public Shared Function GetProcesses() As Process()
        Dim found As New System.Collections.Generic.List(Of Process)
        For Each folder As String In System.IO.Directory.GetDirectories("/proc")
            Dim id As Integer
            If Not Integer.TryParse(System.IO.Path.GetFileName(folder), id) Then Continue For
            Dim args As String()
            Try
                args = System.IO.File.ReadAllText(System.IO.Path.Combine(folder, "cmdline")).Split(ChrW(0))
            Catch ex As System.IO.IOException
                Continue For ' the process has ended
            End Try
            If args(0) = "" Then Continue For ' a kernel thread
            Dim program As String = args(0)
            For Each arg As String In args
                If arg.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) AndAlso System.IO.Path.GetFileName(args(0)).StartsWith("mono") Then
                    program = arg
                    Exit For
                End If
            Next
            found.Add(New Process(System.IO.Path.GetFileName(program), id))
        Next
        Return found.ToArray()
    End Function
End Class
