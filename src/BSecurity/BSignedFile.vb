Imports System.IO
Imports System.Security.Cryptography.Pkcs
Imports System.Text
Imports System.Xml

Namespace BSecurity
    ''' <summary>
    ''' Loads a file that may be plain, Base64 text or CMS-signed, and extracts an XML body whose
    ''' root ends in :FatturaElettronica. It also separates any prefixed Signature block. Problems
    ''' are collected in ExceptionList rather than thrown.
    ''' </summary>
    Public Class BSignedFile
        ''' <summary>
        ''' Data holds the raw file bytes. Data64 holds the bytes decoded from the file's text when
        ''' that text is valid Base64, and IsBase64 tells ReadFile which of the two to use.
        ''' </summary>
        Private Data As Byte() = Nothing
        Private Data64 As Byte() = Nothing
        Private Path As String = ""
        Private IsBase64 As Boolean = False
        Private ReadMode As eReadMode

        ''' <summary>
        ''' Reads the file at once. IsNothing is True only when both the raw read and the Base64
        ''' decode failed. ReadFile must be called afterwards to fill FileContent and SignedContent.
        ''' </summary>
        Public Sub New(ByVal PathFile As String, Optional ReadMode As eReadMode = eReadMode.STANDARD)
            ExceptionList = New List(Of Exception)
            Path = PathFile
            Me.ReadMode = ReadMode
            If Not GetData() Then
                IsNothing = True
            Else
                IsNothing = False
            End If
        End Sub
        ''' <summary>
        ''' The two attempts are independent: a successful Base64 decode sets Check back to True
        ''' even after the raw read failed. A file that is not Base64 text still leaves an exception
        ''' in ExceptionList, so a non-empty list alone does not mean the file is unusable.
        ''' </summary>
        Private Function GetData() As Boolean

            Dim Check As Boolean = True

            Try
                Data = EllaNix.BGlobal.BGlobal.GetByteImage(Path)
            Catch ex As Exception
                ExceptionList.Add(ex)
                Check = False
            End Try
            Try
                Data64 = Convert.FromBase64String(System.IO.File.ReadAllText(Path))
                IsBase64 = True
                Check = True
            Catch ex As Exception
                ExceptionList.Add(ex)
                IsBase64 = False
            End Try

            Return Check

        End Function
        ''' <summary>
        ''' Returns True when the selected mode finished without an exception. A missing XML tag is
        ''' only added to ExceptionList and does not change the result. In SIGNED mode, a file that
        ''' is not valid CMS returns False but still fills FileContent and SignedContent from the
        ''' raw text.
        ''' </summary>
        Public Function ReadFile() As Boolean
            Dim CmsSignedData As SignedCms = Nothing
            Dim subString As String = ""
            Dim ind As Integer = -1
            Try

                If System.IO.File.Exists(Path) = False Then
                    ExceptionList.Add(New Exception("File non trovato."))
                    Return False
                End If


                Select Case ReadMode
                    Case eReadMode.STANDARD
                        If IsBase64 = True Then
                            StreamContent = New MemoryStream(Data64)
                        Else
                            StreamContent = New MemoryStream(Data)
                        End If
                        StreamContent.Position = 0
                        ' The bytes are decoded with the StreamReader default encoding, so
                        ' non-text bytes come through as control or replacement characters that
                        ' PulisciFattura strips below.
                        subString = New StreamReader(StreamContent).ReadToEnd
                        ' Everything before the XML declaration is dropped. Without a declaration,
                        ' the start falls back to the "<" that opens the first prefixed
                        ' FatturaElettronica tag.
                        ind = subString.IndexOf("<?xml")
                        If ind = -1 Then
                            ExceptionList.Add(New Exception("Tag xml non trovato"))
                            ind = subString.IndexOf(":FatturaElettronica")
                            If ind = -1 Then
                                ExceptionList.Add(New Exception("Tag FattturaElettronica non trovato"))
                            Else
                                ' LastIndexOf over the text before the match finds the "<" of the
                                ' prefixed tag, so for <p:FatturaElettronica the cut starts at
                                ' "<p".
                                ind = subString.Substring(0, ind).LastIndexOf("<")
                                If ind = -1 Then
                                    ExceptionList.Add(New Exception("Inizio Tag FattturaElettronica non trovato"))
                                Else
                                    subString = subString.Substring(ind)
                                End If
                            End If
                        Else
                            subString = subString.Substring(ind)
                        End If
                        subString = PulisciFattura(subString)
                        ind = -1
                        ' 20 is the length of ":FatturaElettronica>", so cutting at its first
                        ' occurrence keeps that tag and drops whatever follows it.
                        ind = subString.IndexOf(":FatturaElettronica>")
                        If ind <> -1 Then
                            subString = subString.Substring(0, ind + 20)
                        End If

                        ' GetSigned takes the string ByRef, so the signature block is removed from
                        ' subString before it becomes FileContent.
                        SignedContent = GetSigned(subString, True)
                        FileContent = subString
                    Case eReadMode.SIGNED
                        ' Tries the raw bytes first and then the Base64-decoded bytes. Nothing
                        ' means neither decoded as CMS.
                        CmsSignedData = GetCmsSignedData(False)
                        If CmsSignedData Is Nothing Then
                            ExceptionList.Add(New Exception("Formato file p7m non valido."))
                            If IsBase64 = True Then
                                StreamContent = New MemoryStream(Data64)
                            Else
                                StreamContent = New MemoryStream(Data)
                            End If
                            subString = ReadWithoutCms()
                            SignedContent = GetSigned(subString, True)
                            FileContent = subString
                            Return False
                        Else
                            ' The signed payload replaces the file bytes in StreamContent, and
                            ' ReadFileStream turns it into text.
                            StreamContent = New MemoryStream(CmsSignedData.ContentInfo.Content)
                            FileContent = ReadFileStream()
                        End If

                End Select

                Return True
            Catch ex As Exception
                ExceptionList.Add(ex)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Concatenates the outer XML of each child of the root, so the root element and the XML
        ''' declaration are left out. Reading stops at the first node that is not an element,
        ''' normally the root's end tag.
        ''' </summary>
        Private Function ReadFileStream() As String
            Dim reader As XmlReader = Nothing
            Dim strBody As StringBuilder = Nothing
            If StreamContent Is Nothing Then Return ""

            Try

                StreamContent.Position = 0

                reader = XmlReader.Create(StreamContent, New XmlReaderSettings() With {.IgnoreWhitespace = True, .IgnoreComments = True})

                Dim isEmptyElement As Boolean = reader.IsEmptyElement 'check if xml document is empty

                reader.ReadStartElement()

                If isEmptyElement Then
                    'we don't have anymore content 
                    ExceptionList.Add(New Exception("File vuoto"))
                    Return ""
                End If

                strBody = New StringBuilder()
                ' ReadOuterXml already moves to the next sibling, so no Read between elements.
                While reader.NodeType = XmlNodeType.Element

                    strBody.Append(reader.ReadOuterXml())
                End While

                Return strBody.ToString

            Catch ex As Exception
                ExceptionList.Add(ex)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' A decode failure on the raw bytes makes it call itself once with Base64 set, and a
        ''' second failure returns Nothing. Empty or missing raw bytes return Nothing without trying
        ''' the Base64 bytes.
        ''' </summary>
        Private Function GetCmsSignedData(Optional ByVal Base64 As Boolean = False) As SignedCms

            Dim signedCms As SignedCms = Nothing
            Try
                If Base64 = False Then
                    If Data IsNot Nothing AndAlso Data.Length > 0 Then
                        signedCms = New SignedCms
                        signedCms.Decode(Data)
                    End If
                Else
                    If Data64 IsNot Nothing AndAlso Data64.Length > 0 Then
                        signedCms = New SignedCms
                        signedCms.Decode(Data64)
                    End If
                End If

                Return signedCms
            Catch ex As Exception
                If Base64 Then Return Nothing
                Return GetCmsSignedData(True)
            End Try
        End Function
        ''' <summary>
        ''' Any exception from BGlobal.ReadBinaryFile becomes an empty string plus an entry in
        ''' ExceptionList.
        ''' </summary>
        Private Function ReadWithoutCms() As String
            Try
                Return EllaNix.BGlobal.BGlobal.ReadBinaryFile(Path)
            Catch ex As Exception
                ExceptionList.Add(ex)
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Each pass finds a character with code 0 to 8 and replaces every copy of the matched text
        ''' at once, repeating until that code is gone.
        ''' </summary>
        Private Function ClearXml(ByVal sXml As String) As String
            Dim cXml = sXml
            Dim ind As Integer = -1
            For i As Integer = 0 To 8
                ind = cXml.IndexOf(Chr(i))
                While ind <> -1
                    Dim subSt As String = ""
                    If ind + 2 > cXml.Length Then
                        subSt = cXml.Substring(ind, 2)
                    Else
                        subSt = cXml.Substring(ind, 1)
                    End If
                    cXml = cXml.Replace(subSt, "")
                    ind = cXml.IndexOf(Chr(i))
                End While
            Next
            ' Removes a U+FFFD replacement character followed by code 3 as a pair, before the
            ' single codes are removed.
            cXml = cXml.Replace("�" & Chr(3), "")
            cXml = cXml.Replace(Chr(0), "")
            cXml = cXml.Replace(Chr(1), "")
            cXml = cXml.Replace(Chr(2), "")
            cXml = cXml.Replace(Chr(3), "")
            cXml = cXml.Replace(Chr(4), "")
            cXml = cXml.Replace(Chr(5), "")
            cXml = cXml.Replace(Chr(6), "")
            cXml = cXml.Replace(Chr(7), "")
            cXml = cXml.Replace(Chr(8), "")
            Return cXml
        End Function
        ''' <summary>
        ''' Works left to right, removing each character with code 0 to 8 together with the
        ''' character right after it, then drops U+FFFD replacement characters. The result keeps an
        ''' added trailing CRLF. Empty input, any exception, or more than 30 seconds of work returns
        ''' an empty string.
        ''' </summary>
        Private Function PulisciFattura(ByVal s As String) As String
            Dim FR As String = ""
            Try
                If s = "" Then Return ""
                FR = ""
                ' The added CRLF puts at least two characters after any control character from s,
                ' so the test below always treats that character as one to remove.
                Dim W As String = s & vbCrLf
                Dim FirstIndexToClean As Integer
                Dim CharCode As Integer
                Dim Start As DateTime = Now
                Dim EndTime As DateTime
                FirstIndexToClean = Len(W)
                While FirstIndexToClean > 0
                    FirstIndexToClean = Len(W)
                    ' Finds the earliest of the nine control codes. InStr is 1-based and returns 0
                    ' when a code is absent, so 0 is kept out of the minimum.
                    For CharCode = 0 To 8
                        Dim IndexOfToClean As Integer = InStr(W, Chr(CharCode))
                        If IndexOfToClean <> 0 And IndexOfToClean < FirstIndexToClean Then
                            FirstIndexToClean = IndexOfToClean
                        End If
                    Next
                    If FirstIndexToClean < Len(W) - 1 Then
                        ' In "<a>" & Chr(4) & "Zb</a>" the control character is at position 4, so
                        ' FR gets "<a>" and W resumes at "b</a>", dropping both Chr(4) and Z.
                        FR = FR & Mid(W, 1, FirstIndexToClean - 1)
                        W = Mid(W, FirstIndexToClean + 2)
                    Else
                        ' No control character is left, so the loop ends and the remaining text is
                        ' appended after it.
                        FirstIndexToClean = 0
                    End If
                    EndTime = Now
                    If DateDiff(DateInterval.Second, Start, EndTime) > 30 Then
                        Return ""
                    End If
                End While
                FR = FR & W
                FR = FR.Replace("�", "")
            Catch ex As Exception
                FR = ""
            End Try
            Return FR
        End Function
        ''' <summary>
        ''' Cuts from the "&lt;" before the first ":Signature " through the first ":Signature&gt;"
        ''' and returns that block. With RemoveSignedFromXml it also deletes every identical copy
        ''' from xml, which is passed ByRef. An unprefixed &lt;Signature or a missing end tag
        ''' returns an empty string and leaves xml unchanged.
        ''' </summary>
        Private Function GetSigned(ByRef xml As String, Optional RemoveSignedFromXml As Boolean = True) As String
            Dim iniSigned As Integer = -1
            Dim endSigned As Integer = -1
            Dim SubS As String = ""
            Try

                iniSigned = xml.IndexOf(":Signature ")
                If Not iniSigned = -1 Then
                    Dim [iS] As Integer = xml.Substring(0, iniSigned).LastIndexOf("<")
                    If [iS] = -1 Then
                        ExceptionList.Add(New Exception("Tag chiusura firma mancante"))
                        SubS = ""
                    Else
                        endSigned = xml.IndexOf(":Signature>")
                        If endSigned = -1 Then
                            ExceptionList.Add(New Exception("Tag chiusura firma mancante"))
                            SubS = ""
                        Else
                            ' 11 is the length of ":Signature>", so the block ends just after the
                            ' closing tag's ">".
                            SubS = xml.Substring([iS], endSigned + 11 - [iS])
                            If RemoveSignedFromXml = True Then xml = xml.Replace(SubS, "")
                        End If

                    End If
                Else
                    SubS = ""
                End If
                Return SubS
            Catch ex As Exception
                ExceptionList.Add(ex)
                Return ""
            End Try
        End Function

#Region "Properties"
        ''' <summary>
        ''' True when the constructor could read neither the raw bytes nor Base64 text.
        ''' </summary>
        Public Property IsNothing As Boolean = False
        ''' <summary>
        ''' Created in the constructor and added to by GetData, ReadFile, ReadFileStream,
        ''' ReadWithoutCms and GetSigned; nothing in this class clears it.
        ''' </summary>
        Public Property ExceptionList As List(Of Exception) = Nothing
        ''' <summary>
        ''' Set by ReadFile to the decoded file or to the CMS payload. In STANDARD mode it has
        ''' already been read to the end.
        ''' </summary>
        Public Property StreamContent As MemoryStream = Nothing
        Public Property FileContent As String = ""
        Public Property SignedContent As String = ""
#End Region
#Region "Enums"
        ''' <summary>
        ''' STANDARD scans the file's text for the XML body. SIGNED first decodes the file as CMS
        ''' and reads the XML from its content.
        ''' </summary>
        Public Enum eReadMode As Byte
            STANDARD
            SIGNED
        End Enum
#End Region
    End Class
End Namespace
