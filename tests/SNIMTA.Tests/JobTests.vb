' One test for each job of SNIMTA, each started the way MailEnable starts it.
Public Class JobTests

    ''' <summary>
    ''' Most tests share this command file: one sender and two recipients, so a kept message leaves
    ''' both of its queue files in place.
    ''' </summary>
    Friend Shared ReadOnly Command As String = MailEnable.Lines("Sender=[SMTP:joe@example.com]", "Recipients=[SMTP:ann@example.org];[SMTP:bob@example.org]")

    ''' <summary>
    ''' The empty element becomes the blank line where EvaluateContent stops reading headers, so
    ''' Message("Lunch") gives a From line, a Subject line, a blank line and "See you at noon.",
    ''' each ended by CRLF.
    ''' </summary>
    Friend Shared Function Message(Subject As String, Optional Body As String = "See you at noon.", Optional From As String = "Joe <joe@example.com>") As String
        Return MailEnable.Lines("From: " & From, "Subject: " & Subject, "", Body)
    End Function

    ' MSG1 goes to the banned bob@example.org as well, MSG2 only to ann@example.org.
    Friend Shared Sub QueueBannedThenClean(Mail As MailEnable)
        Mail.Queue(Command, Message("Lunch"), Id:="MSG1")
        Mail.Queue(MailEnable.Lines("Sender=[SMTP:joe@example.com]", "Recipients=[SMTP:ann@example.org]"), Message("Lunch"), Id:="MSG2")
    End Sub

    <Fact>
    Public Sub BannedSenderIsDeleted()
        Dim Mail As New MailEnable("LogToConsole=yes", Addresses:="joe@example.com")
        ' Left counts the command file and the message file, so zero means the rejected message
        ' was deleted from both folders.
        Assert.Contains("Message Rejected", Mail.Queue(Command, Message("Lunch")))
        Assert.Equal(0, Mail.Left())
    End Sub

    <Fact>
    Public Sub MessageWithoutRecipientsOrSenderIsDeleted()
        Dim Mail As New MailEnable("LogToConsole=yes")
        Assert.Contains("No recipient section", Mail.Queue("Sender=[SMTP:joe@example.com]", Message("Lunch"), Id:="MSG1"))
        Assert.Contains("No sender section", Mail.Queue("Recipients=[SMTP:ann@example.org]", Message("Lunch"), Id:="MSG2"))
        ' Each message lacks one section, so the sum is zero only if both were deleted.
        Assert.Equal(0, Mail.Left("MSG1") + Mail.Left("MSG2"))
    End Sub

    <Fact>
    Public Sub BannedPhraseInSubjectIsDeleted()
        Dim Mail As New MailEnable("StatToFile=yes", Phrases:="(b)free(b)")
        Mail.Queue(Command, Message("Re: free lunch"))
        Assert.Equal(0, Mail.Left())
        ' Row 0 is the header. The keyword column shows each (b) as a space, which matches the
        ' subject once it is padded with spaces.
        Assert.Contains("'Re: free lunch','BannedPhraseInHeader',' free '", Mail.Stats()(1))
    End Sub

    <Fact>
    Public Sub BannedPhraseInHtmlBodyIsDeleted()
        Dim Mail As New MailEnable("StatToFile=yes", Phrases:="(b)free cruise(b)")
        ' The word is uppercase, wrapped in tags and split from "cruise" by a line break, yet the
        ' body is expected to match after NoTags and JClean.
        Mail.Queue(Command, Message("Lunch", "<p>Win a <b>FREE</b>" & vbCrLf & "cruise!</p>"))
        Assert.Equal(0, Mail.Left())
        Assert.Contains("'BannedPhraseInBody'", Mail.Stats()(1))
    End Sub

    <Fact>
    Public Sub IgnoredSenderIsLeftUntouched()
        Dim Mail As New MailEnable("LogToConsole=yes", Phrases:="(b)free(b)", IgnoreFrom:="JOE@example.com")
        ' The ignore entry differs in case from the sender. A skipped message prints neither the
        ' Rejected nor the Accepted line, and both of its files stay.
        Assert.DoesNotContain("Message", Mail.Queue(Command, Message("free lunch")))
        Assert.Equal(2, Mail.Left())
    End Sub

    <Fact>
    Public Sub CleanMessageIsAccepted()
        ' The positional arguments fill all three lists, but none of them matches this message.
        Dim Mail As New MailEnable("LogToConsole=yes" & vbCrLf & "DebugLevel=5", "spam.example", "(b)free(b)", "nobody@example.net")
        Assert.Contains("Message Accepted OK", Mail.Queue(Command, Message("Lunch")))
        Assert.Equal(2, Mail.Left())
    End Sub

    <Fact>
    Public Sub WussModeKeepsSpamAndMarksItsSubject()
        Dim Mail As New MailEnable("WussMode=yes", Phrases:="(b)free(b)")
        Mail.Queue(Command, Message("Re: free lunch"))
        Assert.Equal(2, Mail.Left())
        ' WussMode leaves both files queued and rewrites the message file with SNIMTA_SPAM before
        ' the subject.
        Assert.Equal({"From: Joe <joe@example.com>", "Subject: SNIMTA_SPAM Re: free lunch", "", "See you at noon."}, File.ReadAllLines(Mail.QueueFile("MSG1")))
    End Sub

    <Fact>
    Public Sub ConfigIsRead()
        ' The # line is skipped, and keys and values are read whatever their case or the spaces
        ' around the equals sign. So WussMode keeps the rejected message, the stats hold a header
        ' and one row, and LogToEvent=no leaves no events.
        Dim Mail As New MailEnable(MailEnable.Lines("# settings", "DEBUGLEVEL = 5", "LogToConsole=Yes", "StatToFile=YES", "LogToEvent=no", "WussMode=yes"), Addresses:="joe@example.com")
        Assert.Contains("Message Rejected", Mail.Queue(Command, Message("Lunch")))
        Assert.Equal(2, Mail.Left())
        Assert.Equal(2, Mail.Stats().Length)
        Assert.Empty(Mail.Events())
    End Sub

    <Fact>
    Public Sub SfConnectorIsIgnored()
        Dim Mail As New MailEnable("", Addresses:="joe@example.com")
        Mail.Queue(Command, Message("Lunch"), "SF")
        ' With an empty config, SF messages are passed over, so even a banned sender leaves both
        ' files in place.
        Assert.Equal(2, Mail.Left(Connector:="sf"))
    End Sub

    <Fact>
    Public Sub StatisticsGetOneRowEachUnderOneHeader()
        ' The run uses a German culture, and the assertions check everything after the date, so
        ' those columns must not vary with culture.
        Dim Mail As New MailEnable("StatToFile=yes", Addresses:="bob@example.org") With {.Lang = "de_DE.UTF-8"}
        QueueBannedThenClean(Mail)
        Dim Rows() As String = Mail.Stats()
        Assert.Equal(3, Rows.Length)
        Assert.Equal("'Date Time','From','To','Subject','Status','KeyWord','Message'", Rows(0))
        ' The To column ends each recipient with a comma, and quotes inside a field are doubled.
        ' The message column holds the error followed by the earlier long message in parentheses.
        Assert.EndsWith("','joe@example.com','ann@example.org,bob@example.org,','','BannedAddress','bob@example.org','Recipient address ''bob@example.org'' matches a banned address.(Address ''bob@example.org'' matched banned address ''bob@example.org''.)'", Rows(1))
        Assert.EndsWith("','joe@example.com','ann@example.org,','Lunch','OK','',''", Rows(2))
    End Sub

    <Fact>
    Public Sub EventLogEntriesFollowTheLevel()
        Dim Mail As New MailEnable("DebugLevel=5", Addresses:="bob@example.org")
        QueueBannedThenClean(Mail)
        Dim Events() As String = Mail.Events()
        ' DebugLevel=5 logs the rejection as EntryType 2, a warning, and the acceptance as
        ' EntryType 4, information.
        Assert.Equal(2, Events.Length)
        Assert.Single(Events, Function(E) E.Contains("EntryType: 2") And E.Contains("Message Rejected"))
        Assert.Single(Events, Function(E) E.Contains("EntryType: 4") And E.Contains("Message Accepted OK"))
    End Sub

    <Fact>
    Public Sub DebugCopiesAreRemovedAfterProcessing()
        Dim Mail As New MailEnable("DebugLevel=7" & vbCrLf & "LogToEvent=no")
        Mail.Queue(Command, Message("Lunch"))
        Assert.Equal(2, Mail.Left())
        ' DebugLevel=7 writes debug copies into the stats folder, and after a normal run they are
        ' removed.
        Assert.Empty(Directory.GetFiles(Path.Combine(Mail.Own, "stats")))
    End Sub

End Class
