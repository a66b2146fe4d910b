' Builds dialog request XML as plain text for a terminal, and parses the terminal's DialogRs reply
' back into a selection id and any entered text. Every builder writes the same frame: an XML
' declaration, a DialogRq root, and one Data element. Data carries CmdType, the fixed EventId
' 308051, the terminal id, the display text and a timeout, followed by optional Input and
' Selection children. Caller strings pass through XmlAttr before they go inside double-quoted
' attributes, while integer ids and lengths are written as their decimal text. The readers convert
' the byte array with Bytes2String, load it into an XmlDocument and read attributes of
' DialogRs/Data, falling back to 0 or "0" when an element or attribute is absent.
Imports Velvero.MTMSTools.GeneralConvert
Imports System.Xml

''' <summary>
''' Holds only Shared functions and no fields, so calls need no instance, share no state and need no
''' particular order.
''' </summary>
Public Class DialogMessage

    'Returns Dialog message text and selectionNames for YES/NO
    Public Shared Function DialogSelectList_YesNo _
    (ByVal sDisplayText As String, _
    ByVal iMTMSID As Integer, _
    ByVal iYes As Integer, ByVal sYes As String, _
    ByVal iNo As Integer, ByVal sNo As String) As String
        ' The timeout is fixed at 60000, and the two selections are written yes first, then no,
        ' each with the caller's id and escaped label; for iMTMSID 7 the Data tag carries
        ' TerminalId="7".
        Return _
        "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
        "<DialogRq>" & vbCrLf & _
        vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & _
        """ Timeout=""60000"">" & vbCrLf & _
        vbTab & vbTab & "<Selection Id=""" & iYes & """ Text=""" & XmlAttr(sYes) & """ />" & vbCrLf & _
        vbTab & vbTab & "<Selection Id=""" & iNo & """ Text=""" & XmlAttr(sNo) & """ />" & vbCrLf & _
        vbTab & "</Data>" & vbCrLf & _
        "</DialogRq>"
    End Function

    'Returns Dialog message text, timeout and selectionNames for YES/NO
    Public Shared Function DialogSelectList_YesNoTimeout _
    (ByVal sDisplayText As String, ByVal sTimeout As String, _
    ByVal iMTMSID As Integer, _
    ByVal iYes As Integer, ByVal sYes As String, _
    ByVal iNo As Integer, ByVal sNo As String) As String
        ' Same message as DialogSelectList_YesNo except that Timeout takes the caller's string
        ' after escaping, with no numeric check made here.
        Return _
        "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
        "<DialogRq>" & vbCrLf & _
        vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & """ Timeout=""" & XmlAttr(sTimeout) & _
        """>" & vbCrLf & _
        vbTab & vbTab & "<Selection Id=""" & iYes & """ Text=""" & XmlAttr(sYes) & """ />" & vbCrLf & _
        vbTab & vbTab & "<Selection Id=""" & iNo & """ Text=""" & XmlAttr(sNo) & """ />" & vbCrLf & _
        vbTab & "</Data>" & vbCrLf & _
        "</DialogRq>"
    End Function

    'Returns Dialog message text, input field and selectionNames for YES/NO
    Public Shared Function DialogInput_YesNo _
    (ByVal sDisplayText As String, ByVal iLen As Integer, _
    ByVal iMTMSID As Integer, _
    ByVal iYes As Integer, ByVal sYes As String, _
    ByVal iNo As Integer, ByVal sNo As String) As String
        ' The Input element comes before the selections; iLen is written as plain decimal text
        ' with no range check, so 0 or a negative value is sent as given.
        Return _
        "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
        "<DialogRq>" & vbCrLf & _
        vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & _
        """ Timeout=""60000"">" & vbCrLf & _
        vbTab & vbTab & "<Input Length=""" & iLen & """ />" & vbCrLf & _
        vbTab & vbTab & "<Selection Id=""" & iYes & """ Text=""" & XmlAttr(sYes) & """ />" & vbCrLf & _
        vbTab & vbTab & "<Selection Id=""" & iNo & """ Text=""" & XmlAttr(sNo) & """ />" & vbCrLf & _
        vbTab & "</Data>" & vbCrLf & _
        "</DialogRq>"
    End Function

    'Returns Dialog message text
    Public Shared Function DialogText(ByVal sDisplayText As String, ByVal iMTMSID As Integer) As String
        ' Text only: no Input or Selection children, CmdType A and the fixed 60000 timeout.
        Return _
         "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
         "<DialogRq>" & vbCrLf & _
         vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & _
         """ Timeout=""60000"">" & vbCrLf & _
         vbTab & "</Data>" & vbCrLf & _
         "</DialogRq>"
    End Function

    'Returns Dialog message text and timeout
    Public Shared Function DialogTextAndTimeout _
    (ByVal sDisplayText As String, ByVal sTimeout As String, _
    ByVal iMTMSID As Integer) As String
        ' Unlike DialogText, this sends CmdType D and uses the caller's timeout string.
        Return _
        "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
        "<DialogRq>" & vbCrLf & _
        vbTab & "<Data CmdType=""D"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & _
        """ Timeout=""" & XmlAttr(sTimeout) & """>" & vbCrLf & _
        vbTab & "</Data>" & vbCrLf & _
        "</DialogRq>"
    End Function

    'Returns Dialog message text
    Public Shared Function DialogTextAndNoTimeout(ByVal sDisplayText As String, ByVal iMTMSID As Integer) As String
        ' Also CmdType D, but the Timeout attribute is written present and empty rather than left
        ' out.
        Return _
         "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
         "<DialogRq>" & vbCrLf & _
         vbTab & "<Data CmdType=""D"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & _
        """ Timeout="""">" & vbCrLf & _
         vbTab & "</Data>" & vbCrLf & _
         "</DialogRq>"
    End Function

    'Returns Dialog message text and selectionNames for N choises
    Public Shared Function DialogSelectList_MultipleChoises _
    (ByVal sDisplayText As String, _
    ByVal iMTMSID As Integer, _
    ByVal i1 As Integer, ByVal s1 As String, _
    ByVal i2 As Integer, ByVal s2 As String, _
    ByVal i3 As Integer, ByVal s3 As String, _
    ByVal i4 As Integer, ByVal s4 As String, _
    ByVal iChoices As Integer) As String
        ' Only one of these arrays is filled per call; String.Concat joins its elements with no
        ' separator, so how the text is split into elements does not change the result.
        Dim s2Choices, s3Choices, s4Choices As String()
        ' Counts other than 2, 3 or 4 match no branch, and the function reaches End Function
        ' without a Return, so VB gives back Nothing.
        If iChoices = 2 Then       'Returns Dialog message text and selectionNames for 2 choises
            s2Choices = New String() _
            {
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
            "<DialogRq>" & vbCrLf & _
            vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & _
            """ Timeout=""60000"">" & vbCrLf & _
            vbTab & vbTab & "<Selection Id=""" & i1 & """ Text=""" & XmlAttr(s1) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & i2 & """ Text=""" & XmlAttr(s2) & """ />" & vbCrLf, _
            vbTab & "</Data>" & vbCrLf, _
            "</DialogRq>"
            }
            Return String.Concat(s2Choices)
        ElseIf iChoices = 3 Then    'Returns Dialog message text and selectionNames for 3 choises
            s3Choices = New String() _
            {
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
            "<DialogRq>" & vbCrLf & _
            vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & _
            """ Timeout=""60000"">" & vbCrLf & _
            vbTab & vbTab & "<Selection Id=""" & i1 & """ Text=""" & XmlAttr(s1) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & i2 & """ Text=""" & XmlAttr(s2) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & i3 & """ Text=""" & XmlAttr(s3) & """ />" & vbCrLf, _
            vbTab & "</Data>" & vbCrLf, _
            "</DialogRq>"
            }
            Return String.Concat(s3Choices)
        ElseIf iChoices = 4 Then    'Returns Dialog message text and selectionNames for 4 choises
            s4Choices = New String() _
            {
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
            "<DialogRq>" & vbCrLf & _
            vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & _
            """ Timeout=""60000"">" & vbCrLf & _
            vbTab & vbTab & "<Selection Id=""" & i1 & """ Text=""" & XmlAttr(s1) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & i2 & """ Text=""" & XmlAttr(s2) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & i3 & """ Text=""" & XmlAttr(s3) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & i4 & """ Text=""" & XmlAttr(s4) & """ />" & vbCrLf, _
            vbTab & "</Data>" & vbCrLf, _
            "</DialogRq>"
            }
            Return String.Concat(s4Choices)
        End If
    End Function

    'Returns Dialog message text and selectionNames for N choises
    Public Shared Function DialogSelectList_MultipleChoisesArray _
    (ByVal sDisplayText As String, _
    ByVal iMTMSID As Integer, _
    ByVal sMessageArray(,) As String, _
    ByVal iChoices As Integer) As String
        ' sMessageArray is read by row: column 0 is a selection id and column 1 its label, both
        ' escaped as text, so ids need not be numeric here. Rows 0 to iChoices-1 must exist or an
        ' IndexOutOfRangeException is thrown.
        Dim s2Choices, s3Choices, s4Choices As String()
        ' For 2 or 3 choices, one more Selection follows with Id -1 and the label from
        ' sMessageArray(0, 2), so the array needs a third column. With rows (5, Yes) and (6, No)
        ' and (0, 2) = Cancel, the message lists 5 Yes, 6 No, then -1 Cancel.
        If iChoices = 2 Then       'Returns Dialog message text and selectionNames for 2 choises
            s2Choices = New String() _
            {
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
            "<DialogRq>" & vbCrLf & _
            vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & _
            """ Timeout=""60000"">" & vbCrLf & _
            vbTab & vbTab & "<Selection Id=""" & XmlAttr(sMessageArray(0, 0)) & """ Text=""" & XmlAttr(sMessageArray(0, 1)) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & XmlAttr(sMessageArray(1, 0)) & """ Text=""" & XmlAttr(sMessageArray(1, 1)) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & -1 & """ Text=""" & XmlAttr(sMessageArray(0, 2)) & """ />" & vbCrLf, _
            vbTab & "</Data>" & vbCrLf, _
            "</DialogRq>"
            }
            Return String.Concat(s2Choices)
        ElseIf iChoices = 3 Then    'Returns Dialog message text and selectionNames for 3 choises
            s3Choices = New String() _
            {
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
            "<DialogRq>" & vbCrLf & _
            vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & _
            """ Timeout=""60000"">" & vbCrLf & _
            vbTab & vbTab & "<Selection Id=""" & XmlAttr(sMessageArray(0, 0)) & """ Text=""" & XmlAttr(sMessageArray(0, 1)) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & XmlAttr(sMessageArray(1, 0)) & """ Text=""" & XmlAttr(sMessageArray(1, 1)) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & XmlAttr(sMessageArray(2, 0)) & """ Text=""" & XmlAttr(sMessageArray(2, 1)) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & -1 & """ Text=""" & XmlAttr(sMessageArray(0, 2)) & """ />" & vbCrLf, _
            vbTab & "</Data>" & vbCrLf, _
            "</DialogRq>"
            }
            Return String.Concat(s3Choices)
        ElseIf iChoices = 4 Then    'Returns Dialog message text and selectionNames for 4 choises
            ' With 4 choices, no Id -1 selection is added and column 2 is never read; other counts
            ' return Nothing as in DialogSelectList_MultipleChoises.
            s4Choices = New String() _
            {
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
            "<DialogRq>" & vbCrLf & _
            vbTab & "<Data CmdType=""A"" EventId=""308051"" TerminalId=""" & iMTMSID & """ DisplayText=""" & XmlAttr(sDisplayText) & _
            """ Timeout=""60000"">" & vbCrLf & _
            vbTab & vbTab & "<Selection Id=""" & XmlAttr(sMessageArray(0, 0)) & """ Text=""" & XmlAttr(sMessageArray(0, 1)) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & XmlAttr(sMessageArray(1, 0)) & """ Text=""" & XmlAttr(sMessageArray(1, 1)) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & XmlAttr(sMessageArray(2, 0)) & """ Text=""" & XmlAttr(sMessageArray(2, 1)) & """ />" & vbCrLf, _
            vbTab & vbTab & "<Selection Id=""" & XmlAttr(sMessageArray(3, 0)) & """ Text=""" & XmlAttr(sMessageArray(3, 1)) & """ />" & vbCrLf, _
            vbTab & "</Data>" & vbCrLf, _
            "</DialogRq>"
            }
            Return String.Concat(s4Choices)
        End If
    End Function

    'Reads out selectionId from Dialog response
    Public Shared Function ReadSelectionId(ByVal sXml As Byte()) As Integer
        Dim xmlDoc As XmlDocument = New XmlDocument
        ' LoadXml throws XmlException if the converted text is not well-formed, and nothing here
        ' catches it.
        xmlDoc.LoadXml(Bytes2String(sXml))
        Dim xn As XmlNode
        ' Item returns the first child element with exactly that name, so the reply must nest Data
        ' directly under a DialogRs root or xn ends up Nothing.
        xn = xmlDoc.Item("DialogRs")
        If Not xn Is Nothing Then xn = xn.Item("Data")
        ' False converted to Integer is 0, so a missing element or attribute returns 0, which a
        ' caller cannot tell apart from a real selection id 0.
        If xn Is Nothing Then Return False
        If xn.Attributes("SelectionId") Is Nothing Then Return False
        ' CInt throws InvalidCastException when the attribute text is not numeric, for example ids
        ' taken from DialogSelectList_MultipleChoisesArray that are words.
        Return CInt(xn.Attributes("SelectionId").Value)
    End Function

    'Reads out selectionId from Dialog response as String
    Public Shared Function ReadSelectionIdString(ByVal sXml As Byte()) As String
        Dim xmlDoc As XmlDocument = New XmlDocument
        xmlDoc.LoadXml(Bytes2String(sXml))
        Dim xn As XmlNode
        xn = xmlDoc.Item("DialogRs")
        If Not xn Is Nothing Then xn = xn.Item("Data")
        ' 0 converted to String is "0", so a missing node yields "0" rather than Nothing or an
        ' empty string.
        If xn Is Nothing Then Return 0
        If xn.Attributes("SelectionId") Is Nothing Then Return 0
        ' The value is returned unchanged, so non-numeric ids come back here where ReadSelectionId
        ' would throw.
        Return xn.Attributes("SelectionId").Value
    End Function

    'Reads out input from Dialog response
    Public Shared Function ReadInput(ByVal sXml As Byte(), ByRef sInput As String) As Integer
        ' sInput is written only when InputText exists; otherwise it keeps whatever the caller
        ' passed in, so callers should set it before the call.
        Dim xmlDoc As XmlDocument = New XmlDocument
        xmlDoc.LoadXml(Bytes2String(sXml))
        Dim xn As XmlNode
        xn = xmlDoc.Item("DialogRs")
        If Not xn Is Nothing Then xn = xn.Item("Data")
        If xn Is Nothing Then Return False
        ' A reply with a selection but no text returns the id and leaves sInput untouched.
        If xn.Attributes("InputText") Is Nothing _
        AndAlso Not xn.Attributes("SelectionId") Is Nothing Then
            Return CInt(xn.Attributes("SelectionId").Value)
        End If
        ' With neither attribute present this returns 0 through the False conversion.
        If xn.Attributes("InputText") Is Nothing Then Return False
        sInput = xn.Attributes("InputText").Value

        ' Text without a SelectionId sets sInput and returns 0; for InputText="1234"
        ' SelectionId="2" the result is 2, with sInput set to "1234".
        If xn.Attributes("SelectionId") Is Nothing Then Return False
        Return CInt(xn.Attributes("SelectionId").Value)
    End Function

    ''' <summary>
    ''' Escapes the four characters that would otherwise end or alter a double-quoted attribute.
    ''' Ampersand is replaced first so the entities added by the later replacements are not escaped
    ''' a second time; for a&lt;b &amp; "c" the result is a&amp;lt;b &amp;amp;
    ''' &amp;quot;c&amp;quot;.
    ''' </summary>
    Private Shared Function XmlAttr(ByVal s As String) As String
        ' Nothing becomes an empty attribute value instead of raising NullReferenceException on
        ' Replace.
        If s Is Nothing Then Return ""
        Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
    End Function

End Class
