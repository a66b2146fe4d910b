' Tests DialogMessage as a caller uses it: the builders' text, and UTF-8 reply bytes handed to the readers.
Public Class DialogMessageTests

    ''' <summary>
    ''' Builds reply bytes the way a terminal's UTF-8 reply would arrive, so the readers are tested
    ''' on bytes rather than on a string.
    ''' </summary>
    Private Shared Function Reply(ByVal s As String) As Byte()
        Return Encoding.UTF8.GetBytes(s)
    End Function

    ''' <summary>
    ''' Counts non-overlapping occurrences by how much the string shrinks when they are removed:
    ''' taking "ab" out of "abxab" removes 4 characters, and 4 \ 2 = 2. The part must not be empty.
    ''' </summary>
    Private Shared Function Count(ByVal s As String, ByVal part As String) As Integer
        Return (s.Length - s.Replace(part, "").Length) \ part.Length
    End Function

    <Fact>
    Public Sub YesNoSelection()
        ' Checks the whole request exactly: CRLF line ends, tab indents, the default 60000
        ' timeout, and the selections in argument order.
        Assert.Equal(
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
            "<DialogRq>" & vbCrLf &
            vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""7"" DisplayText=""Continue?"" Timeout=""60000"">" & vbCrLf &
            vbTab & vbTab & "<Selection Id=""1"" Text=""Yes"" />" & vbCrLf &
            vbTab & vbTab & "<Selection Id=""2"" Text=""No"" />" & vbCrLf &
            vbTab & "</Data>" & vbCrLf &
            "</DialogRq>",
            DialogMessage.DialogSelectList_YesNo("Continue?", 7, 1, "Yes", 2, "No"))
        ' The Timeout variant writes the caller's string in place of the default 60000.
        Assert.Contains("Timeout=""30000"">", DialogMessage.DialogSelectList_YesNoTimeout("Continue?", "30000", 7, 1, "Yes", 2, "No"))
    End Sub

    <Fact>
    Public Sub InputWithYesNo()
        Dim s As String = DialogMessage.DialogInput_YesNo("PIN", 4, 7, 1, "OK", 2, "Cancel")
        ' The Input element must come before the first selection, not after it.
        Assert.True(s.IndexOf("<Input Length=""4"" />") < s.IndexOf("<Selection Id=""1"" Text=""OK"" />"))
        Assert.Contains("<Selection Id=""2"" Text=""Cancel"" />", s)
    End Sub

    <Fact>
    Public Sub TextMessages()
        Assert.Contains("<Data CmdType=""A"" EventId=""308051"" TerminalId=""7"" DisplayText=""Hi"" Timeout=""60000"">",
                        DialogMessage.DialogText("Hi", 7))
        ' Both timeout variants use CmdType D instead of A. The no-timeout one writes an empty
        ' Timeout attribute rather than leaving the attribute out.
        Assert.Contains("<Data CmdType=""D"" EventId=""308051"" TerminalId=""7"" DisplayText=""Hi"" Timeout=""5000"">",
                        DialogMessage.DialogTextAndTimeout("Hi", "5000", 7))
        Assert.Contains("<Data CmdType=""D"" EventId=""308051"" TerminalId=""7"" DisplayText=""Hi"" Timeout="""">",
                        DialogMessage.DialogTextAndNoTimeout("Hi", 7))
        ' Plain text requests carry no selections at all.
        Assert.DoesNotContain("Selection", DialogMessage.DialogText("Hi", 7))
    End Sub

    <Theory>
    <InlineData(2)>
    <InlineData(3)>
    <InlineData(4)>
    Public Sub MultipleChoicesFromArguments(ByVal iChoices As Integer)
        ' All four id/label pairs are passed every time. The last argument alone decides how many
        ' of them are written.
        Dim s As String = DialogMessage.DialogSelectList_MultipleChoises("Pick", 7, 1, "A", 2, "B", 3, "C", 4, "D", iChoices)
        Assert.Equal(iChoices, Count(s, "<Selection "))
        ' The last written selection, for example Id 3 with Text C for three choices, must be
        ' followed directly by the closing Data tag, so no unused pair trails it.
        Assert.Contains("<Selection Id=""" & iChoices & """ Text=""" & "ABCD"(iChoices - 1) & """ />" & vbCrLf & vbTab & "</Data>", s)
    End Sub

    ' Id -1 with the label from column 2 of row 0 follows for 2 and 3 choices, none for 4.
    <Theory>
    <InlineData(2, True)>
    <InlineData(3, True)>
    <InlineData(4, False)>
    Public Sub MultipleChoicesFromArray(ByVal iChoices As Integer, ByVal bCancel As Boolean)
        ' Column 0 is the id and column 1 the label. Only column 2 of row 0 is used, as the cancel
        ' label.
        Dim rows(,) As String = {{"5", "Yes", "Cancel"}, {"6", "No", ""}, {"7", "Later", ""}, {"8", "Never", ""}}
        Dim s As String = DialogMessage.DialogSelectList_MultipleChoisesArray("Pick", 7, rows, iChoices)
        Assert.Equal(iChoices + If(bCancel, 1, 0), Count(s, "<Selection "))
        ' Ids come from column 0, so choice n gets id 4+n: the third row gives Id 7 with Text
        ' Later.
        Assert.Contains("<Selection Id=""" & (4 + iChoices) & """ Text=""" & rows(iChoices - 1, 1) & """ />", s)
        ' When the cancel entry is present, it sits last, directly before the closing Data tag.
        Assert.Equal(bCancel, s.Contains("<Selection Id=""-1"" Text=""Cancel"" />" & vbCrLf & vbTab & "</Data>"))
    End Sub

    <Fact>
    Public Sub ChoiceCountOutsideTwoToFourGivesNothing()
        ' Both a count of 5 and a count of 1 give Nothing instead of a partial request.
        Assert.Null(DialogMessage.DialogSelectList_MultipleChoises("Pick", 7, 1, "A", 2, "B", 3, "C", 4, "D", 5))
        Assert.Null(DialogMessage.DialogSelectList_MultipleChoisesArray("Pick", 7, {{"5", "Yes", "Cancel"}}, 1))
    End Sub

    <Fact>
    Public Sub CallerStringsAreEscapedIdsWrittenAsGiven()
        ' Mixes markup characters, a Nothing label and negative ids to show what is escaped and
        ' what is written unchanged.
        Dim s As String = DialogMessage.DialogSelectList_YesNoTimeout("a<b & ""c"">", "<1>", -3, 0, Nothing, -1, "x")
        ' The display text and timeout strings are entity-escaped, quotes included. The integer
        ' terminal id appears as given.
        Assert.Contains("TerminalId=""-3"" DisplayText=""a&lt;b &amp; &quot;c&quot;&gt;"" Timeout=""&lt;1&gt;"">", s)
        ' A Nothing label becomes an empty Text attribute.
        Assert.Contains("<Selection Id=""0"" Text="""" />", s)
        ' Parsing the output back returns the original text, so the escaping round-trips.
        Assert.Equal("a<b & ""c"">", CType(New XmlDocument With {.InnerXml = s}.SelectSingleNode("DialogRq/Data/@DisplayText"), XmlAttribute).Value)
    End Sub

    <Fact>
    Public Sub ReadsChosenSelection()
        ' ReadSelectionId returns a number, while ReadSelectionIdString returns the attribute text
        ' as is, even a non-numeric value like Yes.
        Dim rs As Byte() = Reply("<DialogRs><Data SelectionId=""3"" /></DialogRs>")
        Assert.Equal(3, DialogMessage.ReadSelectionId(rs))
        Assert.Equal("3", DialogMessage.ReadSelectionIdString(rs))
        Assert.Equal("Yes", DialogMessage.ReadSelectionIdString(Reply("<DialogRs><Data SelectionId=""Yes"" /></DialogRs>")))
    End Sub

    <Fact>
    Public Sub ReadsEnteredText()
        Dim sInput As String = ""
        ' The XML declaration and the characters ö and € check UTF-8 decoding end to end.
        Dim rs As Byte() = Reply("<?xml version=""1.0"" encoding=""utf-8""?><DialogRs><Data SelectionId=""2"" InputText=""Syötä summa 12,50 €"" /></DialogRs>")
        Assert.Equal(2, DialogMessage.ReadInput(rs, sInput))
        Assert.Equal("Syötä summa 12,50 €", sInput)
    End Sub

    ''' <summary>
    ''' A wrong root, a wrong child or missing attributes each give 0 (or "0") and leave the
    ''' caller's input variable untouched.
    ''' </summary>
    <Theory>
    <InlineData("<Other><Data SelectionId=""3"" InputText=""x"" /></Other>")>
    <InlineData("<DialogRs><Other SelectionId=""3"" InputText=""x"" /></DialogRs>")>
    <InlineData("<DialogRs><Data /></DialogRs>")>
    Public Sub ReadersFallBackWhenPartsAreMissing(ByVal sXml As String)
        Dim sInput As String = "kept"
        Assert.Equal(0, DialogMessage.ReadSelectionId(Reply(sXml)))
        Assert.Equal("0", DialogMessage.ReadSelectionIdString(Reply(sXml)))
        Assert.Equal(0, DialogMessage.ReadInput(Reply(sXml), sInput))
        Assert.Equal("kept", sInput)
    End Sub

    <Fact>
    Public Sub ReadInputBranches()
        Dim sInput As String = "kept"
        ' Without InputText, the selection id is still returned and sInput keeps its earlier
        ' value.
        Assert.Equal(4, DialogMessage.ReadInput(Reply("<DialogRs><Data SelectionId=""4"" /></DialogRs>"), sInput))
        Assert.Equal("kept", sInput)
        ' Without SelectionId the result is 0, yet InputText is still copied out, so the two
        ' attributes are read independently.
        Assert.Equal(0, DialogMessage.ReadInput(Reply("<DialogRs><Data InputText=""1234"" /></DialogRs>"), sInput))
        Assert.Equal("1234", sInput)
    End Sub

    <Fact>
    Public Sub MalformedReplyThrows()
        ' The unclosed elements make this reply not well-formed. Each reader lets the XmlException
        ' through instead of falling back to 0.
        Dim rs As Byte() = Reply("<DialogRs><Data SelectionId=""1"">")
        Assert.Throws(Of XmlException)(Sub() DialogMessage.ReadSelectionId(rs))
        Assert.Throws(Of XmlException)(Sub() DialogMessage.ReadSelectionIdString(rs))
        Assert.Throws(Of XmlException)(Function() DialogMessage.ReadInput(rs, ""))
    End Sub

End Class
