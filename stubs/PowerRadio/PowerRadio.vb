' Stand-in for the radio program. It creates its message queue with TPlatform.CreateMsgQueue,
' publishes the handle at HKEY_LOCAL_MACHINE\Software\PowerRadio, value hMsgQ, and prints one line
' for each message that TPlatform.ReadMsgQueue returns, decoded with PowerBroadcast, until it is
' stopped.

Module PowerRadio
    Sub Main()
        Dim options As New TPlatform.MSGQUEUEOPTIONS()
        options.Initialize()
        options.bReadAccess = 1
        Dim queue As Integer = TPlatform.CreateMsgQueue("PowerRadio", options)
        If queue = 0 Then
            Console.WriteLine("PowerRadio: no message queue")
            Environment.Exit(1)
        End If
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\PowerRadio")
            key.SetValue("hMsgQ", queue)
            key.Flush()
        End Using
        Console.WriteLine("PowerRadio: listening on queue " & queue)

        Dim message As New PowerBroadcast(options.cbMaxMessage - 1)
        Dim read As Integer, flags As Integer
        While True
            If TPlatform.ReadMsgQueue(queue, message.Data, message.Data.Length, read, -1, flags) Then
                Console.WriteLine("PowerRadio: message " & CInt(message.Message) & ", code " & CInt(message.Flags) & " (" & read & " bytes, flags " & flags & ")")
            End If
        End While
    End Sub
End Module
