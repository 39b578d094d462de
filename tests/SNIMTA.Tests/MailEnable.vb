' Test helper: a temporary MailEnable folder. Each message is queued, and SNIMTA started on it,
' through MailEnable's stand-in stubs/mailenable.sh, as the README does.
Friend Class MailEnable

    ''' <summary>
    ''' A new GUID in the 32-digit N format gives each instance its own folder, so tests do not
    ''' share queue, stat or event files.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "snimta-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Own As String = Path.Combine(Folder, "Program", "SNIMTA")
    ' The culture SNIMTA runs in, as LANG names it; Nothing keeps this run's own.
    Public Lang As String

    ''' <summary>
    ''' Every list file is written, empty when its argument is left out, so each file exists.
    ''' </summary>
    Public Sub New(Config As String, Optional Addresses As String = "", Optional Phrases As String = "", Optional IgnoreFrom As String = "")
        Directory.CreateDirectory(Own)
        File.WriteAllText(Path.Combine(Own, "SNIMTA.cfg"), Config)
        File.WriteAllText(Path.Combine(Own, "bannedaddresses.txt"), Addresses)
        File.WriteAllText(Path.Combine(Own, "bannedphrases.txt"), Phrases)
        File.WriteAllText(Path.Combine(Own, "ignorefromaddresses.txt"), IgnoreFrom)
    End Sub

    ''' <summary>
    ''' The last line is ended as well: Lines("a", "b") gives "a", CRLF, "b", CRLF.
    ''' </summary>
    Public Shared Function Lines(ParamArray Text() As String) As String
        Return String.Join(vbCrLf, Text) & vbCrLf
    End Function

    ' Queues one message, starts SNIMTA on it and returns what SNIMTA wrote to the console.
    Public Function Queue(Command As String, Message As String, Optional Connector As String = "SMTP", Optional Id As String = "MSG1") As String
        Dim CmdFile As String = Path.Combine(Folder, Id & ".cmd")
        Dim MsgFile As String = Path.Combine(Folder, Id & ".msg")
        File.WriteAllText(CmdFile, Command)
        File.WriteAllText(MsgFile, Message)
        Dim Dir As String = AppDomain.CurrentDomain.BaseDirectory
        ' This walks up from the test output folder until one holds stubs/mailenable.sh. TrimEnd
        ' makes GetDirectoryName climb a level instead of only dropping a trailing slash.
        Do Until File.Exists(Path.Combine(Dir, "stubs", "mailenable.sh"))
            Dir = Path.GetDirectoryName(Dir.TrimEnd("/"c))
        Loop
        ' Joining with quote-space-quote and wrapping the whole string in quotes passes each of
        ' the six arguments quoted, so paths with spaces stay whole.
        Dim Start As New ProcessStartInfo("bash", String.Join(""" """, """" & Path.Combine(Dir, "stubs", "mailenable.sh"), Folder, Connector, Id, CmdFile, MsgFile & """"))
        ' Shell execution must be off for output redirection and for the environment variables set
        ' below.
        Start.UseShellExecute = False
        Start.RedirectStandardOutput = True
        Start.EnvironmentVariables("SNIMTA_EXE") = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SNIMTA.exe")
        If Lang IsNot Nothing Then Start.EnvironmentVariables("LANG") = Lang
        Using Run As Process = Process.Start(Start)
            ' Reading all output before waiting avoids a hang if the child process fills the pipe.
            Dim Output As String = Run.StandardOutput.ReadToEnd()
            Run.WaitForExit()
            Assert.Equal(0, Run.ExitCode)
            Return Output
        End Using
    End Function

    ''' <summary>
    ''' Queue folders use lowercase connector names, so this default differs from Queue's.
    ''' </summary>
    Public Function QueueFile(Id As String, Optional Connector As String = "smtp") As String
        Return Path.Combine(Folder, "Data", "QUEUES", Connector, "Inbound", "Messages", Id)
    End Function

    ' How many of the message's two queue files are still there.
    Public Function Left(Optional Id As String = "MSG1", Optional Connector As String = "smtp") As Integer
        Dim Inbound As String = Path.Combine(Folder, "Data", "QUEUES", Connector, "Inbound")
        ' CInt(True) is -1 in Visual Basic, so each existing file adds one, and the command file
        ' in Inbound plus the message file in Messages give 2.
        Return -CInt(File.Exists(Path.Combine(Inbound, Id))) - CInt(File.Exists(QueueFile(Id, Connector)))
    End Function

    Public Function Stats() As String()
        Dim StatsDir As String = Path.Combine(Own, "stats")
        If Not Directory.Exists(StatsDir) Then Return New String() {}
        ' The lines of every stat file are joined into one array, and the tests read row 0 as the
        ' header.
        Return Directory.GetFiles(StatsDir, "stat*.csv").SelectMany(Function(F) File.ReadAllLines(F)).ToArray()
    End Function

    Public Function Events() As String()
        Dim Log As String = Path.Combine(Folder, "eventlog", "Application")
        If Not Directory.Exists(Log) Then Return New String() {}
        ' Each file in the Application folder holds the text of one event.
        Return Directory.GetFiles(Log).Select(Function(F) File.ReadAllText(F)).ToArray()
    End Function

End Class
