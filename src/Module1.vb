Imports System.Text


Partial Module Module1

    ' ##############################################################################################
    ' SNIMTA GLOBAL VARIABLES
    ' ##############################################################################################

    ' General (defaults can be changed using the SNIMTA.cfg file) 
    Public Const EVENTSOURCENAME As String = "SNIMTA"
    Public Const PROGRAMNAME As String = "SNIMTA"
    ''' <summary>
    ''' The config accepts 0 to 99; JLog maps levels to event entry types.
    ''' </summary>
    Public DebugLevel As Integer = 3        ' How verbose the logging should be 0 (none) - 9 (a lot) (WARNING: 'highly verbose' nears 1 EVENTLOG entry per header per message)
    Public WussMode As Boolean = False      ' By default leave it FALSE, if FALSE messages will be deleted before leaving the MTA
    Public LogToEvent As Boolean = True     ' By default leave it TRUE, if TRUE SNIMTA will dump messages into the EVENTLOG (nice)
    Public LogToConsole As Boolean = False  ' By default leave it FALSE, if TRUE SNIMTA will dump messages to the Command Console

    ' Stats Gathering Variables (defaults can be changed using the SNIMTA.cfg file) 
    Public StatToFile As Boolean = False        ' By default leave it FALSE, if TRUE SNIMTA will record statistic to CSV files in ..\STATS
    Public StatRecordOK As Boolean = True       ' By default leave it TRUE, if TRUE SNIMTA will record statistics for OK messages when logging to file
    Public StatRecordLong As Boolean = True     ' By default leave it TRUE, if TRUE SNIMTA will record statistics for Long Messages when logging to file

    ' Header Requirements (defaults can be changed using the SNIMTA.cfg file)
    Public ReqToHeader As Boolean = True        ' By default leave it TRUE, if TRUE a message without a sender section is rejected (except from the POP connector)
    Public IgnoreSF As Boolean = True           ' By default leave it TRUE, if TRUE requests from the SF connector are ignored

    ' Other Local Variables
    Public ConnectorCode As String = ""
    Private _Subject As String = ""
    Private _ToString As String = ""
    Private _FromString As String = ""

    ' Statistics Recording Variables
    Private _Status As StatStatus = StatStatus.Unknown
    ''' <summary>
    ''' Holds the entry from the most recent list match, including ignore-from matches.
    ''' </summary>
    Private _KeyWord As String = ""         ' The specific Phrase or Address that caused the decision.
    Private _LongMessage As String = ""     ' A LOT of information about the decision if required.

    ' Marking WUSS MODE Message
    Public WussFlag As String = "SNIMTA_SPAM"

    ' Banned Addresses & Phrases Collections
    Public BannedAddresses As New Collection
    ''' <summary>
    ''' Filled on the first lookup from the matching text file under RootPath, not at startup.
    ''' </summary>
    Public IgnoreFromAddresses As New Collection
    Public BannedPhrases As New Collection

    ' SNIMTA Root Path (read from the registry)
    Public RootPath As String = ""

    ' When set, rejected messages are left untouched.
    Private _Skip As Boolean = False


    ' SNIMTA Statistics Status Enumeration - record what actually happened to a message.
    Public Enum StatStatus
        ''' <summary>
        ''' Stays Unknown when a message fails a missing-header check, since those paths set no
        ''' status.
        ''' </summary>
        Unknown
        OK
        BannedAddress
        BannedPhraseInHeader
        BannedPhraseInBody
    End Enum


    Sub Main()

        ' SNIMTA, a MailEnable Message Queue Processor

        Dim CmdFile As String
        Dim BodyFile As String
        Dim arrRest() As String
        Dim RestStr As String
        Dim MessageID As String
        Dim RegKey As Microsoft.Win32.RegistryKey
        Dim KeyPath As String
        Dim MEDataDir As String
        Dim MEPrgDir As String
        ' SNIMTA now uses its own config file(!!!)
        Dim ConfigFile As String

        ' Find out run commands:
        RestStr = Command() & "      "
        ' Six trailing spaces guarantee the split yields at least seven items, so arrRest(1)
        ' exists even with no arguments. A bare "ABC" gives MessageID "ABC" and an empty
        ' ConnectorCode.
        arrRest = RestStr.Split(" "c)

        ' CreateEventSource throws when the source already exists; the error is ignored so later
        ' runs carry on.
        Try
            ' Setup the event source so we can log errors if we have to.
            EventLog.CreateEventSource(EVENTSOURCENAME, "Application")
        Catch
            ' Kill error if source already exists.
        End Try

        ' SNIMTA @MessageID ConnectorCode
        ConnectorCode = LCase(Trim(arrRest(1)))
        MessageID = arrRest(0)

        Try
            ' Load up our registry key
            RegKey = Microsoft.Win32.Registry.LocalMachine
            KeyPath = "SOFTWARE\Mail Enable\Mail Enable"
            ' OpenSubKey returns Nothing when the key is missing, so the next line throws and the
            ' handler below logs it. A missing value comes back as Nothing, which CStr turns into
            ' "".
            Dim RegSubKey As Microsoft.Win32.RegistryKey = RegKey.OpenSubKey(KeyPath)
            ' Grab information from the MAILENABLE registry
            MEDataDir = CStr(RegSubKey.GetValue("Data Directory"))
            MEPrgDir = CStr(RegSubKey.GetValue("Program Directory"))
            ' and build up the SNIMTA PATH HERE
            RootPath = MEPrgDir & "\SNIMTA"


            ' Build CmdFile, BodyFile, ConfigFile
            CmdFile = MEDataDir & "\QUEUES\" & ConnectorCode & "\Inbound\" & MessageID
            ' The command file and the message file share the MessageID name; the body sits in the
            ' Messages subfolder.
            BodyFile = MEDataDir & "\QUEUES\" & ConnectorCode & "\Inbound\Messages\" & MessageID

            ' The config is read before any JLog call, so the configured DebugLevel and log
            ' targets govern everything Main writes.
            ConfigFile = RootPath & "\SNIMTA.cfg"


            ' Read Configuration values
            ProcessConfig(ConfigFile)

            ' Write the values from the command and config processors to the log.
            JLog("ConnectorCode=" & ConnectorCode, 9)
            JLog("MessageID=" & MessageID, 7)
            JLog("DataDir=" & MEDataDir, 9)
            JLog("CmdFile=" & CmdFile, 9)
            JLog("DataFile=" & BodyFile, 9)
            JLog("WussMode=" & WussMode, 9)
            JLog("LogToEvent=" & LogToEvent, 9)
            JLog("LogToConsole=" & LogToConsole, 9)
            JLog("StatToFile=" & StatToFile, 9)
            JLog("StatRecordOK=" & StatRecordOK, 9)
            JLog("StatRecordLong=" & StatRecordLong, 9)
            JLog("ReqToHeader=" & ReqToHeader, 9)
            JLog("IgnoreSF=" & IgnoreSF, 9)

            ' ConnectorCode is already lowercased, so "SF" on the command line also matches.
            If IgnoreSF And ConnectorCode = "sf" Then
                JLog("Ignoring SF Connector Request.", 5)
                Exit Sub
            End If

            ' Make Debugging Copies if debug level is above 6
            If DebugLevel >= 7 Then MakeDebugCopies(CmdFile, BodyFile, MessageID)
            ' Debug copies are taken before ProcessFile because a rejected message's files may be
            ' deleted or rewritten there. If processing throws, control jumps to the handler below
            ' and the copies are left in place.
            ProcessFile(CmdFile, BodyFile)

            ' Runs after ProcessFile, which fills _Status, _KeyWord and _LongMessage. An SF
            ' request exits earlier and records nothing.
            If StatToFile Then LogStat()

            If DebugLevel >= 7 Then DestroyDebugCopies(MessageID)

        Catch e As Exception
            ' Any exception from the steps above lands here and is written as an Error even when
            ' LogToEvent is off or DebugLevel is 0.
            EventLog.WriteEntry(EVENTSOURCENAME, e.ToString, EventLogEntryType.Error)
        End Try

    End Sub

    Public Sub JLog(ByVal Message As String, Optional ByVal LogLevel As Integer = 5)

        ' Only messages at or below DebugLevel pass. Event entries are Errors below 3, Warnings
        ' for 3 and 4, and Information from 5. With the default of 3 only levels 0 to 3 appear,
        ' and level-10 messages need DebugLevel 10 or more.
        If LogLevel <= DebugLevel Then
            If LogToConsole Then
                Console.WriteLine(Now & " - " & Message)
            End If
            If LogToEvent Then
                If LogLevel < 3 Then
                    EventLog.WriteEntry(EVENTSOURCENAME, Message, EventLogEntryType.Error)
                End If
                If LogLevel >= 3 And LogLevel < 5 Then
                    EventLog.WriteEntry(EVENTSOURCENAME, Message, EventLogEntryType.Warning)
                End If
                If LogLevel >= 5 Then
                    EventLog.WriteEntry(EVENTSOURCENAME, Message, EventLogEntryType.Information)
                End If
            End If
        End If

    End Sub

    Public Sub ProcessFile(ByVal CmdFile As String, ByVal DataFile As String)

        Dim ErrCode As String = ""

        ' A header rejection skips the content check entirely.
        ErrCode = EvaluateHeaders(CmdFile)

        ' If Headers OK then execute content checks.
        If ErrCode = "" Then ErrCode = EvaluateContent(DataFile)
        ' An empty ErrCode means the message passed. When _Skip is set, a rejected message is
        ' neither logged nor deleted nor marked.
        If ErrCode = "" Then

            JLog("Message Accepted OK", 5)
            _Status = StatStatus.OK

        ElseIf Not (_Skip) Then

            ' Log errors to list if not "Watch Only".
            JLog("Message Rejected with Error:" & ErrCode, 3)

            If WussMode = False Then
                ' Delete the message
                Try
                    ' Both deletes share one Try, so a failure deleting the command file also
                    ' leaves the message file in place.
                    If IO.File.Exists(CmdFile) Then IO.File.Delete(CmdFile)
                    If IO.File.Exists(DataFile) Then IO.File.Delete(DataFile)
                Catch e As Exception
                    JLog("Error deleting files '" & CmdFile & "' or '" & DataFile & "': " & e.ToString, 1)
                End Try
            Else
                JLog("Not deleting message, just marking it - program run in WUSS MODE.", 7)
                MarkSpam(DataFile)
            End If

        End If

    End Sub

    Public Function EvaluateHeaders(ByVal FilePath As String) As String

        ' FilePath should be the Full path of the quecommand to be evaluated by SNIMTA.
        ' Returns a Null string if all OK else returns an error message that can be logged for
        ' analysis.

        Dim ErrCode As String = ""
        Dim RecipientList As String
        Dim aRecipients() As String
        Dim SenderAddress As String
        Dim ii As Integer
        Dim i As Integer
        Dim aLine() As String
        Dim TextLine As String
        Dim Parameter As String
        Dim Value As String
        Dim CmdReader As IO.TextReader
        Try
            CmdReader = IO.File.OpenText(FilePath)
        Catch Ex As Exception
            JLog("Could not open HEADER file '" & FilePath & "'!", 1)
            Return Ex.ToString
        End Try

        TextLine = ""
        RecipientList = ""
        SenderAddress = ""
        ii = 0
        Do
            TextLine = CmdReader.ReadLine()

            If Not (TextLine Is Nothing) Then
                If Not (Trim(TextLine) = "") And InStr(TextLine, "=") > 1 Then
                    ' we have a keyword and some data...
                    aLine = TextLine.Split("="c)
                    ' Only the text between the first and second "=" is kept, so "Sender=a=b"
                    ' yields "a". The check above needs "=" after the first character, so a line
                    ' starting with "=" is skipped.
                    Parameter = Trim(LCase(aLine(0)))
                    Value = Trim(aLine(1))
                    JLog(Parameter & "=" & Value, 9)
                    ' Only recipients and sender are used; the other known keys are read and
                    ' ignored. A repeated key overwrites the earlier value.
                    Select Case Parameter
                        Case "domainname"
                        Case "commandtype"
                        Case "recipients"
                            RecipientList = Value
                        Case "sender"
                            SenderAddress = Value
                        Case "retries"
                        Case "nextsendtime"
                        Case "timeacquired"
                        Case "messageid"
                        Case "priority"
                        Case "status"
                        Case "server"
                    End Select
                End If
            End If
            ii += 1
        Loop Until TextLine Is Nothing Or ii > 5000
        If ii > 5000 Then JLog("Looping on Control Headers!", 1)
        ' Finished reading the Control Headers.
        CmdReader.Close()
        CmdReader = Nothing

        ' Check for needed headers.
        If RecipientList = "" Then
            ErrCode = "No recipient section"
            Return ErrCode
        End If
        ' The sender may be missing for the pop connector or when ReqToHeader is off. An empty
        ' sender then passes the ban check, since no non-empty entry is found inside an empty
        ' string.
        If SenderAddress = "" And Not ConnectorCode = "pop" And ReqToHeader Then
            ErrCode = "No sender section"
            Return ErrCode
        End If

        SenderAddress = StripOuter(SenderAddress)
        _FromString &= SenderAddress
        JLog("Sender" & i & ":" & SenderAddress, 9)

        aRecipients = RecipientList.Split(";"c)
        Dim Recipients(aRecipients.GetUpperBound(0)) As String
        For i = 0 To aRecipients.GetUpperBound(0)
            Recipients(i) = StripOuter(aRecipients(i))
            JLog("Recipient #" & i & ":" & Recipients(i), 9)
            ' Every recipient is followed by a comma, including the last.
            _ToString &= Recipients(i) & ","
        Next

        ' The sender is checked before any recipient and the first match returns, so only one
        ' offending address is recorded.
        If IsBannedAddress(SenderAddress) Then
            ErrCode = "Sender address '" & SenderAddress & "' matches a banned address."
            _Status = StatStatus.BannedAddress ' For STAT Record
            ' Wraps the detail set by IsBannedAddress, giving "Sender address '...' matches a
            ' banned address.(Address '...' matched banned address '...'.)".
            _LongMessage = ErrCode & "(" & _LongMessage & ")"
            Return ErrCode
        End If

        For i = 0 To Recipients.GetUpperBound(0)
            If Not (Trim(Recipients(i)) = "") Then
                If IsBannedAddress(Recipients(i)) Then
                    ErrCode = "Recipient address '" & Recipients(i) & "' matches a banned address."
                    _Status = StatStatus.BannedAddress ' For STAT Record
                    _LongMessage = ErrCode & "(" & _LongMessage & ")"
                    Return ErrCode
                End If
            End If
        Next

        Return ""

    End Function

    Public Sub MarkSpam(ByVal FilePath As String)

        ' Rewrites the message, replacing the Subject header with one that carries the
        ' WussFlag so that the message can be filtered on the Subject header.

        Dim ii As Integer
        Dim aRead() As String
        Dim TextLine As String
        Dim Parameter As String
        Dim Value As String
        Dim HeaderEnd As Boolean
        Dim ContentReader As IO.TextReader
        Dim ContentWriter As IO.TextWriter
        ' The message is rewritten into a sibling file ending in "x" and only then swapped in, so
        ' the original stays whole until the rewrite is complete.
        Dim FilePathNew As String = FilePath & "x"

        'Start Reading Headers Here
        HeaderEnd = False
        'TextReader
        Try
            ContentReader = IO.File.OpenText(FilePath)
        Catch Ex As Exception
            JLog("MarkSpam: Could not open input CONTENT file '" & FilePath & "'!", 1)
            Exit Sub
        End Try
        Try
            ContentWriter = IO.File.CreateText(FilePathNew)
        Catch Ex As Exception
            JLog("MarkSpam: Could not open output CONTENT file '" & FilePath & "'!", 1)
            ContentReader.Close()
            Exit Sub
        End Try

        TextLine = ""
        ii = 0

        ' Read and write the headers
        ' Set subject if required.

        Do
            TextLine = ContentReader.ReadLine()
            If Not (TextLine Is Nothing) Then
                ' The first blank line ends the headers; the Else branch below writes it
                ' unchanged.
                If Trim(TextLine) = "" Then
                    HeaderEnd = True
                End If
                If Not (Trim(TextLine) = "") And InStr(TextLine, ":") > 1 Then

                    ' we have a keyword and some data...
                    aRead = TextLine.Split(":"c)
                    Parameter = Trim(LCase(aRead(0)))
                    Value = Trim(aRead(1))
                    JLog(Parameter & ":" & Value, 9)
                    Select Case Parameter
                        Case "subject"
                            ' Every Subject header line is replaced, and the new text is built
                            ' from _Subject rather than from the header's own value.
                            ContentWriter.WriteLine("Subject: " & WussFlag & " " & _Subject)
                        Case Else
                            ContentWriter.WriteLine(TextLine)
                    End Select
                Else
                    ContentWriter.WriteLine(TextLine)
                End If
            End If
            ii += 1
        Loop Until TextLine Is Nothing Or HeaderEnd Or ii > 5000
        If ii > 5000 Then JLog("Looping on Content Headers during Spam Mark!", 1)
        ' Finished Reading (and Rewriting) the Headers.

        ' Now copy the rest of the message unchanged; the blank line that ended the headers is
        ' already written.
        ii = 0
        TextLine = ContentReader.ReadLine()
        ' ii now counts blank lines in the body; copying stops once more than 5000 have been seen.
        Do
            If TextLine Is Nothing Then
            Else
                ContentWriter.WriteLine(TextLine)
                If Trim(TextLine) = "" Then
                    ii += 1
                End If
            End If
            TextLine = ContentReader.ReadLine()
        Loop Until TextLine Is Nothing Or ii > 5000
        If ii > 5000 Then JLog("Looping on Content during Spam Mark!", 1)

        ContentReader.Close()
        ContentWriter.Close()
        ContentReader = Nothing
        ContentWriter = Nothing

        ' The original is deleted before the move. Any failure is swallowed; if the delete fails,
        ' the "x" file is left beside the original.
        Try
            IO.File.Delete(FilePath)
            IO.File.Move(FilePathNew, FilePath)
        Catch Ex As Exception
        End Try

    End Sub

    Public Function NoTags(ByVal MyString As String) As String

        Dim TmpString As New StringBuilder
        Dim OpenPos As Integer
        Dim ClosePos As Integer
        ' The two spaces are added before stripping and stay in the result. Text from each "<" to
        ' the next ">" is removed: "a<b>c" returns "ac  ". A ">" before the next "<" ends the
        ' loop, so "a>b<c>" comes back unchanged apart from the padding.
        Dim PostString As String = MyString & "  "
        Dim ii As Integer = 0
        OpenPos = InStr(PostString, "<")
        ClosePos = InStr(PostString, ">")
        Do While OpenPos > 0 And ClosePos > OpenPos And ii <= 50000
            TmpString.Append(Mid(PostString, 1, OpenPos - 1))
            PostString = Mid(PostString, ClosePos + 1)
            OpenPos = InStr(PostString, "<")
            ClosePos = InStr(PostString, ">")
            ii += 1
        Loop
        If ii >= 50000 Then JLog("Looping in NoTag function? (Remaining string: " & PostString & ")", 1)

        Return TmpString.ToString() & PostString

    End Function

    ''' <summary>
    ''' Turns CR, LF, tab and . ! ? - * into spaces, then collapses runs of spaces: "Hi!!  there."
    ''' becomes "Hi there ".
    ''' </summary>
    Public Function JClean(ByVal MyString As String) As String

        Dim PostString As String = MyString
        Do While InStr(PostString, vbCr) > 0
            PostString = Replace(PostString, vbCr, " ")
        Loop
        Do While InStr(PostString, vbLf) > 0
            PostString = Replace(PostString, vbLf, " ")
        Loop
        Do While InStr(PostString, vbTab) > 0
            PostString = Replace(PostString, vbTab, " ")
        Loop
        Do While InStr(PostString, ".") > 0
            PostString = Replace(PostString, ".", " ")
        Loop
        Do While InStr(PostString, "!") > 0
            PostString = Replace(PostString, "!", " ")
        Loop
        Do While InStr(PostString, "?") > 0
            PostString = Replace(PostString, "?", " ")
        Loop
        Do While InStr(PostString, "-") > 0
            PostString = Replace(PostString, "-", " ")
        Loop
        Do While InStr(PostString, "*") > 0
            PostString = Replace(PostString, "*", " ")
        Loop
        PostString = CollapseSpaces(PostString)

        Return PostString

    End Function

    Public Sub CrackAddress(ByVal OrigStr As String, ByRef NameStr As String, ByRef EmailStr As String)

        JLog("CrackAddress(" & OrigStr & ")", 10)
        If InStr(OrigStr, "<") > 1 Then
            Dim aTmp() As String = Split(OrigStr & "<", "<")
            If Trim(aTmp(1)) = "" Then
                NameStr = ""
                EmailStr = StripOuter2(OrigStr)
            Else
                NameStr = StripOuter2(aTmp(0))
                EmailStr = StripOuter2(aTmp(1))
            End If
        Else
            NameStr = ""
            EmailStr = StripOuter2(OrigStr)
        End If
        ' A non-empty name gets a space on each side: "Joe " becomes " Joe  ".
        If Not NameStr = "" Then NameStr = " " & NameStr & " "
        JLog("CrackAddress: NameStr: " & NameStr, 10)
        JLog("CrackAddress: EmailStr: " & EmailStr, 10)
    End Sub

    Public Function StripOuter(ByVal Address As String) As String

        Return Replace(Replace(Address, "[SMTP:", ""), "]", "")

    End Function

    Public Function StripOuter2(ByVal Address As String) As String

        Return Replace(Replace(Address, "<", ""), ">", "")

    End Function

    Public Function IsBannedAddress(ByVal Address As String) As Boolean

        Dim LAddress As String = LCase(Address)
        Dim ii As Integer = 0

        ' Build the list of banned addresses - only once :)
        If BannedAddresses.Count = 0 Then
            ' The list is read once per run, on the first lookup. A file with no usable lines
            ' leaves the collection empty, so it is reread on every call. A missing file throws
            ' out of this function and ends in the handler in Main.
            Dim aRead As String = ""
            Dim BannedAddressFile As IO.TextReader
            BannedAddressFile = IO.File.OpenText(RootPath & "\bannedaddresses.txt")
            Do
                ' The first pass sees the empty starting value and adds nothing; each pass reads
                ' the next line at the bottom. Lines are trimmed and lowercased, and the empty
                ' check comes first so Substring(0, 1) always has a character. Lines starting with
                ' "#" are comments.
                aRead = LCase(Trim(aRead))
                ' Get rid of blank string and avoid spurious "#" catching.
                If Not aRead = "" Then
                    If Not aRead.Substring(0, 1) = "#" Then
                        BannedAddresses.Add(aRead)
                    End If
                End If
                ii += 1
                aRead = BannedAddressFile.ReadLine()
            Loop Until aRead Is Nothing Or ii > 50000
            BannedAddressFile.Close()
            BannedAddressFile = Nothing
            JLog("Built a list of " & BannedAddresses.Count & " banned addresses.", 9)
        End If

        ' Remember - Collections start at item 1, not item 0.
        JLog("Checking if address '" & LAddress & "' has been banned.", 9)
        For ii = 1 To BannedAddresses.Count
            If InStr(LAddress, BannedAddresses.Item(ii)) Then
                ' Aha! found one
                JLog("Address '" & LAddress & "' matched banned address '" & BannedAddresses.Item(ii) & "'.", 7)
                _KeyWord = BannedAddresses.Item(ii)
                _LongMessage = "Address '" & LAddress & "' matched banned address '" & BannedAddresses.Item(ii) & "'."
                Return True
            End If
        Next
        Return False

    End Function

    Public Function ContainsBannedPhrase(ByVal Phrase As String) As Boolean

        Dim LPhrase As String = LCase(Phrase)
        Dim ii As Integer = 0

        ' Build List
        If BannedPhrases.Count = 0 Then
            Dim aRead As String = ""
            Dim BannedPhrasesFile As IO.TextReader
            BannedPhrasesFile = IO.File.OpenText(RootPath & "\bannedphrases.txt")
            Do
                aRead = LCase(Trim(aRead))
                If Not aRead = "" Then
                    If Not aRead.Substring(0, 1) = "#" Then
                        ' "(b)" in the file stands for a space, so "(b)free(b)" only matches
                        ' "free" with a space on each side.
                        BannedPhrases.Add(Replace(aRead, "(b)", " "))
                    End If
                End If
                ii += 1
                aRead = BannedPhrasesFile.ReadLine()
            Loop Until aRead Is Nothing Or ii > 50000
            BannedPhrasesFile.Close()
            BannedPhrasesFile = Nothing
            JLog("Built a list of " & BannedPhrases.Count & " banned phrases.", 9)
        End If

        ' Remember - Collections start at item 1, not item 0.
        For ii = 1 To BannedPhrases.Count
            If InStr(LPhrase, BannedPhrases.Item(ii)) Then
                ' Aha! found one
                _KeyWord = BannedPhrases.Item(ii)
                ' Only the logged copy is cut to 800 characters; the match itself used the whole
                ' text.
                If LPhrase.Length > 800 Then
                    ' Trim body Phrase for any spam to < 1k for logging.
                    LPhrase = Left(LPhrase, 800)
                End If
                _LongMessage = "Phrase '" & LPhrase & "' contains banned phrase '" & _KeyWord & "'."
                JLog(_LongMessage, 7)
                Return True
            End If
        Next
        Return False

    End Function

    Public Function IsIgnoreFromAddress(ByVal Address As String) As Boolean

        Dim LAddress As String = LCase(Address)
        Dim ii As Integer = 0

        ' Build the list of ignore-from addresses - only once :)
        If IgnoreFromAddresses.Count = 0 Then
            Dim aRead As String = ""
            Dim IgnoreFromAddressesFile As IO.TextReader
            IgnoreFromAddressesFile = IO.File.OpenText(RootPath & "\ignorefromaddresses.txt")
            Do
                aRead = LCase(Trim(aRead))
                If Not aRead = "" Then
                    If Not aRead.Substring(0, 1) = "#" Then
                        IgnoreFromAddresses.Add(aRead)
                    End If
                End If
                ii += 1
                aRead = IgnoreFromAddressesFile.ReadLine()
            Loop Until aRead Is Nothing Or ii > 50000
            IgnoreFromAddressesFile.Close()
            IgnoreFromAddressesFile = Nothing
            JLog("Built a list of " & IgnoreFromAddresses.Count & " ignore from addresses.", 9)
        End If

        ' Remember - Collections start at item 1, not item 0.
        JLog("Checking if address '" & LAddress & "' should be ignored.", 9)
        For ii = 1 To IgnoreFromAddresses.Count
            If InStr(LAddress, IgnoreFromAddresses.Item(ii)) Then
                ' Aha! found one
                JLog("Address '" & LAddress & "' matched from ignore address '" & IgnoreFromAddresses.Item(ii) & "'.", 7)
                _KeyWord = IgnoreFromAddresses.Item(ii)
                _LongMessage = "Address '" & LAddress & "' matched from ignore address '" & IgnoreFromAddresses.Item(ii) & "'."
                Return True
            End If
        Next
        Return False

    End Function

    Public Function CollapseSpaces(ByVal OrigStr As String) As String

        ' Collapses Multiple Spaces in String into single spaces,
        ' Inefficient method at present, but it prevents the need for extraction
        ' of the rest of the string - ie good for those long body strings which
        ' are hard to analyse.

        Dim ii As Integer                           ' Scratch pointer
        Dim LastChar As String                      ' Previous character.
        ' vbNullChar is not a space, so a leading space is kept. Only runs of the space character
        ' shrink, not tabs.
        Dim ThisChar As String = vbNullChar         ' Set so as to guarantee a non space
        Dim BuildString As New StringBuilder        ' builds the stripped return string.

        For ii = 0 To OrigStr.Length - 1
            LastChar = ThisChar
            ThisChar = OrigStr.Substring(ii, 1)
            If Not ((LastChar = " ") And (ThisChar = " ")) Then
                BuildString.Append(ThisChar)
            End If
        Next

        Return BuildString.ToString

    End Function

    Public Sub ProcessConfig(ByVal FilePath As String)

        ' FilePath should be the Full path of the config file to be evaluated by SNIMTA.
        ' Settings found in the file override the defaults above.

        Dim ii As Integer
        Dim TextLine As String
        Dim aLine() As String
        Dim ConfigReader As IO.TextReader
        Dim Parameter As String
        Dim Value As String
        Try
            ConfigReader = IO.File.OpenText(FilePath)
        Catch Ex As Exception
            JLog("Could not open CONFIG file '" & FilePath & "'!", 1)
            Exit Sub
        End Try

        TextLine = ""
        ii = 0

        ' Read the settings, logging each one if necessary.

        Do
            TextLine = ConfigReader.ReadLine()

            If Not (TextLine Is Nothing) Then
                If Not (Trim(TextLine) = "") And InStr(TextLine, "=") > 1 Then
                    ' we have a keyword and some data...
                    aLine = TextLine.Split("="c)
                    Parameter = Trim(LCase(aLine(0)))
                    ' Values are lowercased, so "Yes" and "YES" both work. Each flag can only move
                    ' away from its default; any other value leaves the default in place.
                    Value = Trim(LCase(aLine(1)))
                    ' Logged at the DebugLevel set so far, so a debuglevel line only affects the
                    ' lines after it.
                    JLog(Parameter & "=" & Value, 9)
                    Select Case Parameter
                        Case "debuglevel"
                            If IsNumeric(Value) Then
                                ' Accepts 0 to 99 before rounding. CInt rounds half to even, so
                                ' "7.5" gives 8 and "-0.4" gives 0.
                                If CDbl(Value) > -1 And CDbl(Value) < 100 Then
                                    DebugLevel = CInt(Value)
                                End If
                            End If
                        Case "wussmode"
                            If Value = "yes" Then
                                WussMode = True
                            End If
                        Case "logtoconsole"
                            If Value = "yes" Then
                                LogToConsole = True
                            End If
                        Case "logtoevent"
                            If Value = "no" Then
                                LogToEvent = False
                            End If
                            ' Stat Gathering Additions
                        Case "stattofile"
                            If Value = "yes" Then
                                StatToFile = True
                            End If
                        Case "statrecordok"
                            If Value = "no" Then
                                StatRecordOK = False
                            End If
                        Case "statrecordlong"
                            If Value = "no" Then
                                StatRecordLong = False
                            End If
                            ' Header Requirements
                        Case "reqtoheader"
                            If Value = "no" Then
                                ReqToHeader = False
                            End If
                        Case "ignoresf"
                            If Value = "no" Then
                                IgnoreSF = False
                            End If
                    End Select
                End If
            End If
            ii += 1
        Loop Until TextLine Is Nothing Or ii > 5000
        ConfigReader.Close()
        ConfigReader = Nothing
        If ii > 5000 Then JLog("Looping while reading config!", 1)

    End Sub

    Public Sub LogStat()

        ' This calls the full LogStat(1-6)
        ' using the "current" state variables of SNIMTA.
        LogStat(_FromString, _ToString, _Subject, _Status, _KeyWord, _LongMessage)

    End Sub

    ''' <summary>
    ''' Only OK records can be switched off; every other status is always written.
    ''' </summary>
    Public Sub LogStat(ByVal FromAdd As String, ByVal ToAdd As String, ByVal Subject As String, ByVal Status As StatStatus, ByVal KeyWord As String, ByVal LongMessage As String)

        Dim NowStr As String            ' in smaller messages
        Dim NowArray1() As String
        Dim NowArray2() As String
        Dim NowHH As String             ' in smaller pieces
        Dim NowNN As String
        Dim NowSS As String
        Dim NowDD As String
        Dim NowMM As String
        Dim NowYY As String
        Dim NowDateStr As String        ' in larger message
        Dim NowFNDate As String         ' Now for use in filenaming.
        Dim FullFile As String          ' Path to our stat file we create
        Dim StatWriter As IO.TextWriter
        Dim StatStatusStr As String

        ' *Check* that we want to record OK messages.
        If Status = StatStatus.OK And StatRecordOK = False Then Exit Sub

        Try
            ' Collect datetimestamps.
            NowStr = Now.ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            JLog("NowStr: " & NowStr, 10)
            ' Now is turned into text in a fixed form, whatever the culture: a month-first date part
            ' with "/" separators, a space, then a 24-hour time with ":" separators.
            NowArray1 = NowStr.Split(" "c)
            NowArray2 = NowArray1(1).Split(":"c)

            NowHH = Right("00" & NowArray2(0), 2)
            NowNN = Right("00" & NowArray2(1), 2)
            NowSS = Right("00" & NowArray2(2), 2)
            NowArray2 = NowArray1(0).Split("/"c)
            NowYY = Right("00" & NowArray2(2), 2)
            NowMM = Right("00" & NowArray2(0), 2)
            NowDD = Right("00" & NowArray2(1), 2)
            ' Each field is padded or cut to two digits ("7" gives "07", "1234" gives "34"). The
            ' file name takes the year, month and day in that order, giving one file per day.
            NowFNDate = NowYY & NowMM & NowDD
            NowDateStr = NowYY & "-" & NowMM & "-" & NowDD & " " & NowHH & ":" & NowNN & ":" & NowSS

            ' Build fullpath to stat file.
            Dim Pathname As String = RootPath & "\stats"
            FullFile = Pathname & "\stat" & NowFNDate & ".csv"

            If Not IO.Directory.Exists(Pathname) Then IO.Directory.CreateDirectory(Pathname)
            ' Open the file for writing
            If Not IO.File.Exists(FullFile) Then
                ' The header row is written only when the day's file is created.
                StatWriter = IO.File.CreateText(FullFile)
                ' Write the HEADER here.
                StatWriter.WriteLine("'Date Time','From','To','Subject','Status','KeyWord','Message'")
            Else
                StatWriter = IO.File.AppendText(FullFile)
            End If

            Select Case Status
                Case StatStatus.BannedAddress
                    StatStatusStr = "BannedAddress"
                Case StatStatus.BannedPhraseInBody
                    StatStatusStr = "BannedPhraseInBody"
                Case StatStatus.BannedPhraseInHeader
                    StatStatusStr = "BannedPhraseInHeader"
                Case StatStatus.OK
                    StatStatusStr = "OK"
                Case StatStatus.Unknown
                    StatStatusStr = "Unknown"
            End Select

            ' Clears only this record's copy; _LongMessage itself is untouched.
            If StatRecordLong = False Then LongMessage = ""
            ' A quote inside a field is doubled, so that each field stays one quoted CSV field.
            FromAdd = Replace(FromAdd, "'", "''")
            ToAdd = Replace(ToAdd, "'", "''")
            Subject = Replace(Subject, "'", "''")
            KeyWord = Replace(KeyWord, "'", "''")
            LongMessage = Replace(LongMessage, "'", "''")
            StatWriter.WriteLine("'" & NowDateStr & "','" & FromAdd & "','" & ToAdd & "','" & Trim(Subject) & "','" & StatStatusStr & "','" & KeyWord & "','" & LongMessage & "'")
            StatWriter.Close()
            StatWriter = Nothing

        Catch Ex As Exception
            JLog("Failed to log statistics (Raw Error: " & Ex.ToString & ")", 1)
        End Try

    End Sub

    Public Sub MakeDebugCopies(ByVal CmdFile As String, ByVal DataFile As String, ByVal MsgID As String)

        Dim BuildPath As String
        Dim CmdDFile As String
        Dim DataDFile As String

        ' Copies are named by message ID so DestroyDebugCopies can find them again from the same
        ' ID.
        BuildPath = RootPath & "\stats"

        CmdDFile = BuildPath & "\debug_cmd_" & MsgID & ".txt"
        DataDFile = BuildPath & "\debug_data_" & MsgID & ".txt"

        Try
            ' File.Copy does not overwrite, so an existing copy for the same ID throws and is
            ' logged.
            If Not IO.Directory.Exists(BuildPath) Then IO.Directory.CreateDirectory(BuildPath)
            If IO.File.Exists(CmdFile) Then IO.File.Copy(CmdFile, CmdDFile)
            If IO.File.Exists(DataFile) Then IO.File.Copy(DataFile, DataDFile)
        Catch Ex As Exception
            JLog("Error making copies of message files for debugging '" & CmdFile & "' or '" & DataFile & "': " & Ex.ToString, 1)
        End Try

    End Sub

    Public Sub DestroyDebugCopies(ByVal MsgID As String)

        Dim BuildPath As String
        Dim CmdDFile As String
        Dim DataDFile As String

        BuildPath = RootPath & "\stats"

        CmdDFile = BuildPath & "\debug_cmd_" & MsgID & ".txt"
        DataDFile = BuildPath & "\debug_data_" & MsgID & ".txt"

        Try
            If IO.File.Exists(CmdDFile) Then IO.File.Delete(CmdDFile)
            If IO.File.Exists(DataDFile) Then IO.File.Delete(DataDFile)
        Catch Ex As Exception
            JLog("Error deleting copies of message files for debugging '" & CmdDFile & "' or '" & DataDFile & "': " & Ex.ToString, 1)
        End Try

    End Sub

End Module
