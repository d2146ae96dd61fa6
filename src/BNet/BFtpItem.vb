Namespace BNet
''' <summary>
''' Rappresenta un item sul server FTP all'interno della cartella FTP
''' </summary>
''' <remarks></remarks>
Public Class BFtpItem
    ''' <summary>
    ''' Numbering starts at 1, so a Type of 0 matches neither member.
    ''' </summary>
    Enum eTypeItem As Byte
        FILE = 1
        DIRECTORY = 2
    End Enum
    '
    Private Property ItemSource As String
    Private Property ServerSO As BFtp.eServerSO
    Public Property Data As Date
    Public Property Type As eTypeItem
    Public Property Name As String
    Public Property Size As Integer
    Public Property Permission As String
    Public Property Owner As String
    Public Property ParentFolder As String
    Public Overloads ReadOnly Property FullName() As String
        Get
            Return BGlobal.BGlobal.CreatePathFileWeb(Me.ParentFolder, Me.Name)
        End Get
    End Property
    ''' <summary>
    ''' Parsing runs in the constructor. A line shorter than the fixed columns makes Substring throw
    ''' out of it, and ReadResponse reports that as a read error.
    ''' </summary>
    Public Sub New(ByVal sItem As String, Optional ServerSO As BFtp.eServerSO = BFtp.eServerSO.WINDOWS, Optional ByVal ParentFolder As String = "")
        Me.ItemSource = sItem
        Me.ServerSO = ServerSO
        Me.ParentFolder = ParentFolder
        Read()
    End Sub
    Private Sub Read()
        Me.ItemSource = Me.ItemSource.Replace(vbCr, "").Replace(vbLf, "")
        Dim DataString As String = ""
        Dim TypeString As String = "" 'FILE o DIR per windows, Permission per server linux
        Dim NameString As String = ""
        Dim PermissionString As String = ""
        Dim OwnerString As String = ""
        Dim SizeString As String = ""
        If ServerSO = BFtp.eServerSO.WINDOWS Then
            ' Windows columns are 0-17 date, 18-23 kept as Permission, 24-28 type, 29-38 size and
            ' 39 onward name. Owner stays empty.
            DataString = Me.ItemSource.Substring(0, 18)
            PermissionString = Me.ItemSource.Substring(18, 6)
            TypeString = Me.ItemSource.Substring(24, 5)
            SizeString = Me.ItemSource.Substring(29, 10)
            NameString = Me.ItemSource.Substring(39)
            Me.Data = CDataFTP(DataString.Trim)
            If TypeString.ToUpper.Contains("<DIR>") Then Me.Type = eTypeItem.DIRECTORY Else Me.Type = eTypeItem.FILE
            Me.Name = NameString
            Me.Size = BGlobal.BGlobal.PrendiNumero(SizeString)
            Me.Permission = PermissionString
            Me.Owner = OwnerString
            ' Returning here means the shared assignments below apply to the Linux layout only.
            Return
        Else
            ' Linux columns are 0-9 permissions, 10-14 type field, 15-28 owner, 29-41 size, 42-55
            ' date and 56 onward name.
            PermissionString = Me.ItemSource.Substring(0, 10)
            TypeString = Me.ItemSource.Substring(10, 5)
            OwnerString = Me.ItemSource.Substring(15, 14)
            SizeString = Me.ItemSource.Substring(29, 13)
            DataString = Me.ItemSource.Substring(42, 14)
            NameString = Me.ItemSource.Substring(56)

        End If

        Me.Data = CDataFTP(DataString.Trim)
        If PermissionString.StartsWith("d") Then Me.Type = eTypeItem.DIRECTORY Else Me.Type = eTypeItem.FILE
        Me.Name = NameString
        Me.Size = BGlobal.BGlobal.PrendiNumero(SizeString)
        Me.Permission = PermissionString
        Me.Owner = OwnerString
    End Sub
    Private Function CDataFTP(ByVal sData As String) As Date
        If Me.ServerSO = BFtp.eServerSO.WINDOWS Then
            'Linux Server:   Sep 25 06:17 AM
            'Windows Server:    09 - 27 - 15  08:09PM 

            sData = sData.Replace("  ", " ")
            ' After collapsing double spaces the text is read as "09-27-15 08:09PM": month 0-1,
            ' day 3-4, year 6-7, hour 9-10, minute 12-13 and AM/PM 14-15.
            Dim MonthString As String = sData.Substring(0, 2)
            Dim DayString As String = sData.Substring(3, 2)
            Dim YearString As String = sData.Substring(6, 2)
            Dim HourString As String = sData.Substring(9, 2)
            Dim MinuteString As String = sData.Substring(12, 2)
            Dim AMString As String = sData.Substring(14, 2)
            ' 12AM is hour 0, 12PM hour 12, 08PM hour 20; the two-digit year is read as the
            ' calendar does ("15" is 2015).
            Dim Hour As Integer = BGlobal.BGlobal.PrendiNumero(HourString) Mod 12
            If AMString.ToUpper = "PM" Then Hour += 12
            Dim Year As Integer = Globalization.CultureInfo.InvariantCulture.Calendar.ToFourDigitYear(CInt(YearString))
            Return New Date(Year, MonthString, DayString, Hour, MinuteString, 0)
        Else
            ' "Sep 25 06:17" carries no year, so the current one is prefixed; "Feb 15  2015", for
            ' anything older than six months, carries its own in place of the time. The server writes
            ' English month names, so the text is parsed with the invariant culture.
            If Not sData.Contains(":") Then Return Date.Parse(sData, Globalization.CultureInfo.InvariantCulture)
            Return Date.Parse(Date.Now.Year & " " & sData, Globalization.CultureInfo.InvariantCulture)
        End If
    End Function

End Class
End Namespace
