Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Shared helpers that turn message bodies into quoted-printable text, plain text or HTML. Nothing
''' is kept between calls.
''' </summary>
Public Class QuotedPrintable
    ''' <summary>
    ''' Held by the sender threads around ConvertToText and ConvertToHTML: under Mono, RichTextBoxes
    ''' used on two threads at once corrupt libgdiplus's heap and crash the engine.
    ''' </summary>
    Public Shared ReadOnly RtfLock As New Object
    ''' <summary>
    ''' Encodes Chars(start) through Chars(start + len - 1) as one logical line. A len of 0 writes
    ''' only the closing CRLF.
    ''' </summary>
    Private Shared Function QPEncode(ByVal Chars() As Char, ByVal start As Integer, ByVal len As Integer) As String
        Dim retChar As String = ""
        Dim retCharInt As Integer
        Dim QPString As New System.Text.StringBuilder
        Dim i As Integer, LineLength = 0
        For i = start To start + len - 1
            ' After 75 output characters a soft break "=" plus CRLF is written, so no physical
            ' line goes over 76 characters counting the "=".
            If LineLength Mod 75 = 0 AndAlso LineLength <> 0 Then
                QPString.Append("=").Append(vbCr).Append(vbLf)
                LineLength = 0
            End If
            retCharInt = Asc(Chars(i))
            ' Escaped are control characters, "=" itself, codes above 126, and a "." at the start
            ' of a physical line, so a line never begins with a dot.
            If retCharInt < 32 OrElse retCharInt = 61 OrElse (LineLength = 0 AndAlso retCharInt = 46) OrElse retCharInt > 126 Then
                ' An escape takes three characters. At LineLength 73 it would reach 76, so the
                ' break comes first and the line stays at most 75.
                If LineLength Mod 75 + 3 > 75 Then
                    QPString.Append("=").Append(vbCr).Append(vbLf)
                    LineLength = 0
                End If
                retChar = Hex(retCharInt).ToUpper
                QPString.Append("=")
                ' Hex gives no leading zero, so without this a tab (9) would come out as "=9"
                ' instead of "=09".
                If retChar.Length = 1 Then
                    QPString.Append("0")
                End If
                QPString.Append(retChar)
                LineLength += 3
            Else
                QPString.Append(Chars(i))
                LineLength += 1
            End If
        Next i
        ' Every encoded line ends with a hard CRLF, the last line of the message included.
        Return QPString.Append(vbCr).Append(vbLf).ToString
    End Function
    ''' <summary>
    ''' Splits the input at CR and LF and encodes each non-empty line on its own. An empty array
    ''' returns an empty string.
    ''' </summary>
    Public Shared Function Encode(ByVal CharsToEncode() As Char) As String
        Dim CharsExamined, LineCount, start As Integer
        Dim retString As New System.Text.StringBuilder

        ' Search for a place to start encoding 
        CharsExamined = 0
        ' Any run of CR and LF characters counts as one break, so blank lines are dropped: "a" CR
        ' LF CR LF "b" becomes "a" CRLF "b" CRLF.
        While CharsExamined < CharsToEncode.Length
            ' Find an empty line or the end of the string, making the number of
            ' characters to encode on this line 0 if there is no room for encoding
            LineCount = 0
            start = CharsExamined
            While CharsExamined < CharsToEncode.Length AndAlso CharsToEncode(CharsExamined) <> vbLf AndAlso CharsToEncode(CharsExamined) <> vbCr
                LineCount += 1
                CharsExamined += 1
            End While
            ' A zero-length line only happens when the input starts with CR or LF, and QPEncode is
            ' not called for it.
            If LineCount > 0 Then
                retString.Append(QPEncode(CharsToEncode, start, LineCount))
            End If

            ' Process the CRLF characters until another character is found
            While CharsExamined < CharsToEncode.Length AndAlso (CharsToEncode(CharsExamined) = vbLf OrElse CharsToEncode(CharsExamined) = vbCr)
                CharsExamined += 1
            End While
            ' The end of the while loop encodes more characters if necessary
        End While
        Return retString.ToString
    End Function
    ''' <summary>
    ''' Reads msg as RTF and returns its unformatted text. If the control rejects the RTF, the error
    ''' is logged and the input is returned unchanged.
    ''' </summary>
    Public Shared Function ConvertToText(ByVal msg As String) As String
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        Using rtfHolder As New System.Windows.Forms.RichTextBox
            Try
                rtfHolder.DetectUrls = False
                rtfHolder.CausesValidation = False
                rtfHolder.WordWrap = False
                rtfHolder.Rtf = msg

                Return rtfHolder.Text
            Catch ex As Exception
                Log.LogError(ex)
                Return msg
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Rebuilds the RTF as HTML one character at a time. A new span opens whenever font, size or
    ''' colour changes, with bold, italic, underline, alignment and bullet tags added. On any error
    ''' the input is returned unchanged.
    ''' </summary>
    Public Shared Function ConvertToHTML(ByVal msg As String) As String
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        Using rtfHolder As New System.Windows.Forms.RichTextBox
            Try
                ' For Mono: selecting characters that scroll the control sideways waits for ever on the X
                ' connection that Application.Run reads on the main thread; a control this wide never scrolls.
                rtfHolder.Width = Integer.MaxValue
                rtfHolder.DetectUrls = False
                rtfHolder.CausesValidation = False
                rtfHolder.WordWrap = False
                rtfHolder.Rtf = msg
                Dim textLength As Integer = rtfHolder.Text.Length
                ' Empty RTF text gives an empty string, not an empty html document.
                If textLength = 0 Then
                    Return ""
                End If
                ' Selecting the first character makes the Selection values below describe it, so
                ' the opening span matches the start of the text.
                rtfHolder.Select(0, 1)
                Dim rtfText As String = rtfHolder.Text
                ' Capacity is an estimate of 1.5 times the text length, e.g. 1000 characters
                ' reserve 1500. The builder still grows if the markup needs more.
                Dim retStr As New System.Text.StringBuilder(CInt((textLength * 1.5)))

                Dim selColor As Color = rtfHolder.SelectionColor
                Dim selBackColor As Color = rtfHolder.SelectionBackColor
                ' OriginalFontName can be Nothing, and then the font's Name is used. Every later
                ' font gets the same fallback.
                Dim selName As String = rtfHolder.Font.OriginalFontName
                If selName Is Nothing Then
                    selName = rtfHolder.Font.Name
                End If
                If rtfHolder.SelectionFont IsNot Nothing Then
                    selName = rtfHolder.SelectionFont.OriginalFontName
                    If selName Is Nothing Then
                        selName = rtfHolder.SelectionFont.Name
                    End If
                End If
                Dim selSize As Single = rtfHolder.Font.Size
                If rtfHolder.SelectionFont IsNot Nothing Then
                    selSize = rtfHolder.SelectionFont.Size
                End If

                Dim selAlign As System.Windows.Forms.HorizontalAlignment = HorizontalAlignment.Left
                Dim prevAlign As Boolean = False
                Dim prevBold As Boolean = False
                Dim prevItalic As Boolean = False
                Dim prevUnderline As Boolean = False
                Dim prevBullet As Boolean = False
                Dim startOfLine As Boolean = True
                Dim startOfList As Boolean = False
                Dim prevSpace As Boolean = False

                Dim textChar As String = " "
                ' The mask drops the alpha byte and PadLeft restores leading zeros. Opaque blue
                ' &HFF0000FF gives "FF", which is written as "0000FF".
                retStr.AppendLine("<html><style>").AppendLine("<!--").AppendLine("p, li, div, ul {margin:0in;margin-bottom:.0001pt;}").AppendLine("-->").AppendLine("</style>").Append("<span style=""font-family: ").Append(selName).Append("; font-size: ").Append(selSize).Append("pt; color: #").Append(Hex(selColor.ToArgb() And &HFFFFFF).PadLeft(6, "0"c)).Append(";")
                ' realistically you would need to check if any color has background color, so what I did is text backcolor is set or not set.
                If Not selBackColor.IsSystemColor Then
                    retStr.Append(" background-color: #").Append(Hex(selBackColor.ToArgb() And &HFFFFFF).PadLeft(6, "0"c))
                End If
                retStr.Append(""">")
                For Index As Integer = 0 To textLength - 1
                    rtfHolder.Select(Index, 1)
                    Dim rtfFont As Font = rtfHolder.SelectionFont
                    If rtfFont Is Nothing Then
                        rtfFont = rtfHolder.Font
                    End If

                    ' we can consider this same as a special condition if it changes make a new span
                    If rtfFont.Size <> selSize OrElse
                       (rtfFont.OriginalFontName <> selName AndAlso (rtfFont.OriginalFontName IsNot Nothing OrElse rtfFont.Name <> selName)) OrElse
                        rtfHolder.SelectionColor <> selColor OrElse rtfHolder.SelectionBackColor <> selBackColor Then
                        selColor = rtfHolder.SelectionColor
                        selBackColor = rtfHolder.SelectionBackColor
                        selName = rtfFont.OriginalFontName
                        If selName Is Nothing Then
                            selName = rtfFont.Name
                        End If
                        selSize = rtfFont.Size

                        retStr.Append("</span><span style=""font-family: ").Append(selName).Append("; font-size: ").Append(selSize).Append("pt; color: #").Append(Hex(selColor.ToArgb() And &HFFFFFF).PadLeft(6, "0"c)).Append(";")
                        ' realistically you would need to check if any color has background color, so what I did is text backcolor is set or not set.
                        If Not selBackColor.IsSystemColor Then
                            retStr.Append(" background-color: #").Append(Hex(selBackColor.ToArgb() And &HFFFFFF).PadLeft(6, "0"c))
                        End If
                        retStr.Append(""">")
                    End If
                    ' ======== end of special condition

                    If rtfHolder.SelectionAlignment <> selAlign Then
                        prevAlign = True ' we must close this at end of line.
                        selAlign = rtfHolder.SelectionAlignment
                        ' Left is the default, so only other alignments open a block, e.g.
                        ' <div align="center">, and it is closed at the next line feed.
                        If selAlign <> HorizontalAlignment.Left Then
                            retStr.Append("<div align=""").Append(selAlign.ToString.ToLower).Append(""">")
                        End If
                    End If
                    If rtfHolder.SelectionBullet <> prevBullet Then
                        prevBullet = rtfHolder.SelectionBullet
                        If prevBullet = False Then
                            retStr.Append("</ul>")
                        Else
                            ' startOfList makes the first character after "<ul>" open an "<li>"
                            ' even if it is not at the start of a line.
                            retStr.Append("<ul>")
                            startOfList = True
                        End If
                    End If
                    If rtfFont.Bold <> prevBold Then
                        prevBold = rtfFont.Bold
                        If prevBold = False Then
                            retStr.Append("</b>")
                        Else
                            retStr.Append("<b>")
                        End If
                    End If
                    If rtfFont.Italic <> prevItalic Then
                        prevItalic = rtfFont.Italic
                        If prevItalic = False Then
                            retStr.Append("</i>")
                        Else
                            retStr.Append("<i>")
                        End If
                    End If
                    If rtfFont.Underline <> prevUnderline Then
                        prevUnderline = rtfFont.Underline
                        If prevUnderline = False Then
                            retStr.Append("</u>")
                        Else
                            retStr.Append("<u>")
                        End If
                    End If

                    textChar = rtfText.Chars(Index)
                    If (prevBullet AndAlso startOfLine) OrElse (startOfList) Then
                        retStr.Append("<li>&nbsp;")
                        startOfLine = False
                        startOfList = False
                    End If
                    Select Case textChar
                        Case "<"
                            textChar = "&lt;"
                            startOfLine = False
                            prevSpace = False
                        Case ">"
                            textChar = "&gt;"
                            startOfLine = False
                            prevSpace = False
                        Case "&"
                            textChar = "&amp;"
                            startOfLine = False
                            prevSpace = False
                        Case """"
                            textChar = "&quot;"
                            startOfLine = False
                            prevSpace = False
                        ' The control separates lines with LF only, so this is the one line break
                        ' handled. It ends a list item, a plain line with "<br>", or an aligned
                        ' block.
                        Case vbLf
                            If prevBullet Then
                                retStr.Append("</li>")
                            ElseIf Not prevAlign Then
                                retStr.Append("<br>")
                            ElseIf prevAlign Then
                                ' An empty aligned line gets a non-breaking space so the block is
                                ' not empty.
                                If startOfLine Then
                                    retStr.Append("&nbsp;")
                                End If
                                retStr.Append("</div>")
                                selAlign = HorizontalAlignment.Left
                            End If
                            prevAlign = False
                            startOfLine = True
                            prevSpace = False
                        Case vbTab
                            textChar = "&nbsp;&nbsp;&nbsp;&nbsp;"
                            prevSpace = True
                        Case " "
                            ' HTML collapses whitespace, so a leading space or a space after
                            ' another space is written as &nbsp; to keep it. Three spaces after
                            ' text become " &nbsp;&nbsp;".
                            If startOfLine OrElse prevSpace Then
                                textChar = "&nbsp;"
                            End If
                            prevSpace = True
                        Case Else
                            If AscW(textChar) > 255 Then
                                textChar = "&#" & AscW(textChar) & ";"
                            End If
                            startOfLine = False
                            prevSpace = False
                    End Select
                    retStr.Append(textChar)
                Next Index
                If prevBold = True Then
                    retStr.Append("</b>")
                End If
                If prevItalic = True Then
                    retStr.Append("</i>")
                End If
                If prevUnderline = True Then
                    retStr.Append("</u>")
                End If
                If prevBullet = True Then
                    retStr.Append("</ul>")
                End If
                ' Links are added only after the whole document is built, so they wrap the final
                ' escaped text.
                Return FindAndReplaceURLs(retStr.Append("</span></html>")) ' just keeping a closing indicator

            Catch ex As Exception
                ' should intercept exceptions from the RTB control
                Log.LogError(ex)
                Return msg
            End Try
        End Using
    End Function

    Private Shared Function FindAndReplaceURLs(ByVal strHTML As System.Text.StringBuilder) As String
        Dim pos, ePos As Integer
        Dim retHTML As String = strHTML.ToString()
        pos = retHTML.IndexOf("http://", StringComparison.InvariantCultureIgnoreCase)
        Dim strURL As String
        While pos >= 0 ' found link
            ' find the end of the link (space) (line end is a space character, but use line feed just in case
            ePos = retHTML.IndexOfAny((vbLf & " <" & vbCr).ToCharArray, pos)
            If ePos < 0 Then ePos = retHTML.Length
            strURL = retHTML.Substring(pos, ePos - pos)
            retHTML = retHTML.Insert(pos, "<a tag="""" href=""")
            ' The first insert is 16 characters long, so the old end ePos has moved to ePos + 16.
            retHTML = retHTML.Insert(ePos + 16, """>" & strURL & "</a>")
            ' Skips the whole anchor just written: 16 for the opening text, 2 for the closing
            ' quote and ">", the address, and 4 for "</a>". A 20-character address moves pos 42
            ' past ePos, so neither copy of it is matched again.
            pos = ePos + 16 + strURL.Length + 6
            pos = retHTML.IndexOf("http://", pos, StringComparison.InvariantCultureIgnoreCase)
        End While
        pos = retHTML.IndexOf("https://", StringComparison.InvariantCultureIgnoreCase)
        While pos >= 0 ' found link
            ' find the end of the link (space) (line end is a space character, but use line feed just in case
            ePos = retHTML.IndexOfAny((vbLf & " <" & vbCr).ToCharArray, pos)
            If ePos < 0 Then ePos = retHTML.Length
            strURL = retHTML.Substring(pos, ePos - pos)
            retHTML = retHTML.Insert(pos, "<a tag="""" href=""")
            retHTML = retHTML.Insert(ePos + 16, """>" & strURL & "</a>")
            pos = ePos + 16 + strURL.Length + 6
            pos = retHTML.IndexOf("https://", pos, StringComparison.InvariantCultureIgnoreCase)
        End While
        Return retHTML
    End Function
End Class
