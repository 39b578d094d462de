Partial Module Module1

    Public Function EvaluateContent(ByVal FilePath As String) As String

        ' FilePath should be the Full path of the message file to be evaluated by SNIMTA.
        ' Returns a Null string if all OK else returns an error message that can be logged for
        ' analysis.

        Dim ErrCode As String = ""
        Dim ii As Integer
        Dim ColonPos As Integer
        Dim TextLine As String
        Dim Parameter As String
        Dim Value As String
        Dim FromValue As String
        Dim FromName As String = ""
        Dim FromEmail As String = ""
        Dim HeaderEnd As Boolean
        ' The leading space lets "(b)" match the first word of the body.
        Dim BodyText As New StringBuilder(" ")
        Dim ContentReader As IO.TextReader
        Try
            ContentReader = IO.File.OpenText(FilePath)
        Catch Ex As Exception
            JLog("Could not open CONTENT file '" & FilePath & "'!", 1)
            Return Ex.ToString
        End Try

        ' Read the headers up to the first blank line.
        TextLine = ""
        FromValue = ""
        HeaderEnd = False
        ii = 0
        Do
            TextLine = ContentReader.ReadLine()
            If Not (TextLine Is Nothing) Then
                If Trim(TextLine) = "" Then
                    HeaderEnd = True
                End If
                ColonPos = InStr(TextLine, ":")
                If Not (Trim(TextLine) = "") And ColonPos > 1 Then
                    ' we have a keyword and some data, the value is all after the first colon.
                    Parameter = Trim(LCase(Left(TextLine, ColonPos - 1)))
                    Value = Trim(Mid(TextLine, ColonPos + 1))
                    JLog(Parameter & ":" & Value, 9)
                    Select Case Parameter
                        Case "subject"
                            _Subject = Value
                        Case "from"
                            FromValue = Value
                    End Select
                End If
            End If
            ii += 1
        Loop Until TextLine Is Nothing Or HeaderEnd Or ii > 5000
        If ii > 5000 Then JLog("Looping on Content Headers!", 1)

        ' The rest of the message is the body.
        ii = 0
        Do
            TextLine = ContentReader.ReadLine()
            If Not (TextLine Is Nothing) Then
                BodyText.Append(TextLine & vbCrLf)
                If Trim(TextLine) = "" Then
                    ii += 1
                End If
            End If
        Loop Until TextLine Is Nothing Or ii > 5000
        If ii > 5000 Then JLog("Looping on Content!", 1)
        ContentReader.Close()
        ContentReader = Nothing

        CrackAddress(FromValue, FromName, FromEmail)
        If IsIgnoreFromAddress(FromEmail) Then
            ' Watch only: a rejection of this message leaves it untouched.
            JLog("From address '" & FromEmail & "' is ignored, watching only.", 7)
            _Skip = True
        End If

        If ContainsBannedPhrase(" " & _Subject & " ") Then
            ErrCode = "Subject '" & _Subject & "' contains a banned phrase."
        ElseIf ContainsBannedPhrase(FromName) Then
            ErrCode = "From name '" & Trim(FromName) & "' contains a banned phrase."
        End If
        If Not ErrCode = "" Then
            _Status = StatStatus.BannedPhraseInHeader ' For STAT Record
            _LongMessage = ErrCode & "(" & _LongMessage & ")"
            Return ErrCode
        End If

        If ContainsBannedPhrase(JClean(NoTags(BodyText.ToString))) Then
            ErrCode = "Message body contains a banned phrase."
            _Status = StatStatus.BannedPhraseInBody ' For STAT Record
            _LongMessage = ErrCode & "(" & _LongMessage & ")"
            Return ErrCode
        End If

        Return ""

    End Function

End Module
