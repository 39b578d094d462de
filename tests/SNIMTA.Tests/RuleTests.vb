' The rules that SNIMTA's jobs rest on, each case started the way MailEnable starts it.
Public Class RuleTests

    <Fact>
    Public Sub AddressListSkipsCommentsIgnoresCaseAndChecksEveryRecipient()
        ' The # line is a comment, so only the padded, mixed-case entry counts, and it has to
        ' match the second recipient.
        Dim Mail As New MailEnable("LogToConsole=yes", Addresses:=MailEnable.Lines("# joe@example.com", "  BOB@Example.ORG  "))
        Assert.Contains("Rejected with Error:Recipient address 'bob@example.org'", Mail.Queue(JobTests.Command, JobTests.Message("Lunch")))
        Assert.Equal(0, Mail.Left())
    End Sub

    <Theory>
    <InlineData("POP", "")>
    <InlineData("SMTP", "ReqToHeader=no")>
    Public Sub SenderMayBeMissingForPopOrWithoutReqToHeader(Connector As String, Config As String)
        Dim Mail As New MailEnable(Config)
        Mail.Queue("Recipients=[SMTP:ann@example.org]", JobTests.Message("Lunch"), Connector)
        ' In both cases the message stays queued even though its command has no sender section.
        Assert.Equal(2, Mail.Left(Connector:=Connector.ToLower()))
    End Sub

    <Theory>
    <InlineData("free lunch", "Hi", "BannedPhraseInHeader")>
    <InlineData("Lunch: for free", "Hi", "BannedPhraseInHeader")>
    <InlineData("Lunch", "free lunch", "BannedPhraseInBody")>
    <InlineData("Lunch", "It is" & vbCrLf & "<b>free</b>", "BannedPhraseInBody")>
    <InlineData("freedom", "<i>freedom</i> for all", "OK")>
    Public Sub SpacedPhraseMatchesWholeWordsOnly(Subject As String, Body As String, Status As String)
        ' "Lunch: for free" is taken from after the header's first colon, and the space padding
        ' lets a word at the end match. In "freedom", free has no space after it, so that message
        ' passes as OK.
        Dim Mail As New MailEnable("StatToFile=yes", Phrases:="(b)free(b)")
        Mail.Queue(JobTests.Command, JobTests.Message(Subject, Body))
        ' In the first data row, the subject column is followed directly by the status column.
        Assert.Contains("','" & Subject & "','" & Status & "'", Mail.Stats()(1))
    End Sub

    <Fact>
    Public Sub FromNameIsCheckedAndBareFromAddressIsIgnored()
        Dim Mail As New MailEnable("StatToFile=yes", Phrases:="(b)free(b)", IgnoreFrom:="joe@example.com")
        ' The From name "Free Offers" matches despite its capital letter. MSG2's bare From address
        ' is on the ignore list, so its banned subject leaves it queued.
        Mail.Queue(JobTests.Command, JobTests.Message("Lunch", From:="Free Offers <promo@example.net>"), Id:="MSG1")
        Mail.Queue(JobTests.Command, JobTests.Message("free lunch", From:="joe@example.com"), Id:="MSG2")
        Assert.Contains("'BannedPhraseInHeader',' free ','From name ''Free Offers''", Mail.Stats()(1))
        Assert.Equal(0, Mail.Left("MSG1"))
        Assert.Equal(2, Mail.Left("MSG2"))
    End Sub

    <Fact>
    Public Sub OutOfRangeOrUnknownSettingsKeepDefaultsAndSfCanBeProcessed()
        ' DebugLevel=150 is out of range and WussMode=true is not "yes", so both keep their
        ' defaults: the message is deleted and no ConnectorCode text is printed. IgnoreSF=no lets
        ' the SF message be checked.
        Dim Mail As New MailEnable(MailEnable.Lines("DebugLevel=150", "WussMode=true", "LogToConsole=yes", "IgnoreSF=no"), Addresses:="joe@example.com")
        Dim Output As String = Mail.Queue(JobTests.Command, JobTests.Message("Lunch"), "SF")
        Assert.Contains("Message Rejected", Output)
        Assert.DoesNotContain("ConnectorCode=", Output)
        Assert.Equal(0, Mail.Left(Connector:="sf"))
    End Sub

    <Fact>
    Public Sub StatisticsCanLeaveOutOkRowsAndLongMessages()
        Dim Mail As New MailEnable(MailEnable.Lines("StatToFile=yes", "StatRecordOK=no", "StatRecordLong=no"), Addresses:="bob@example.org")
        JobTests.QueueBannedThenClean(Mail)
        Dim Rows() As String = Mail.Stats()
        ' StatRecordOK=no drops MSG2's row, and StatRecordLong=no empties MSG1's message column.
        Assert.Equal(2, Rows.Length)
        Assert.EndsWith("'BannedAddress','bob@example.org',''", Rows(1))
    End Sub

    <Fact>
    Public Sub ExceptionIsLoggedAsErrorAndLeavesDebugCopies()
        Dim Mail As New MailEnable("DebugLevel=7")
        ' A folder where the address list should be makes reading the list throw.
        File.Delete(Path.Combine(Mail.Own, "bannedaddresses.txt"))
        Directory.CreateDirectory(Path.Combine(Mail.Own, "bannedaddresses.txt"))
        Mail.Queue(JobTests.Command, JobTests.Message("Lunch"))
        Assert.Equal(2, Mail.Left())
        ' The exception is logged as EntryType 1, an error, with a stack trace naming
        ' IsBannedAddress, and the message stays queued.
        Assert.Single(Mail.Events(), Function(E) E.Contains("EntryType: 1") And E.Contains("at SNIMTA.Module1.IsBannedAddress"))
        ' After the failure, the debug copies keep the exact content of the command and message
        ' files.
        Assert.Equal(JobTests.Command, File.ReadAllText(Path.Combine(Mail.Own, "stats", "debug_cmd_MSG1.txt")))
        Assert.Equal(JobTests.Message("Lunch"), File.ReadAllText(Path.Combine(Mail.Own, "stats", "debug_data_MSG1.txt")))
    End Sub

End Class
