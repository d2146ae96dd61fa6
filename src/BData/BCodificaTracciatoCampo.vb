' Describes one field of a record layout and converts fixed-format date/time text into a Date.
' CodificaData walks FormatoDataOra one character at a time and reads the character at the same
' index in the input. It sorts that character into day, month, year, hour, minute or second by the
' format letter. It then rebuilds a slash-and-colon string for CDate.
Imports EllaNix.BEnumerations

Namespace BData
Public Class BCodificaTracciatoCampo
    Public Sub New()
    End Sub

    Public Property NomeCampo As String

    Public Property PosizioneCampo As Integer

    Public Property LungCampo As Integer

    Public Property FormatoCampo As eFormatoCampoCodificaTracciato

    Public Property FormatoDataOra As String

    Public Property NumeroDecimali As Byte

    Public Property TipoDatoCampo As eTipoDatoCodificaTracciato

    Public Property PrefissoCampo As String

    Public Property Note As String

    Public Function CodificaData(Data As String) As Date
        Dim StrParte As String
        Dim CarFormato As Char

        Dim aD = ""
        Dim aM = ""
        Dim aA = ""
        Dim oH = ""
        Dim oM = ""
        Dim oS = ""
        Dim Parte As Char = Nothing
        StrParte = Data

        Dim i As Integer
        ' Data must be at least as long as FormatoDataOra, because each format index is also read
        ' from Data; a shorter input makes Substring throw. Example: format "ddMMyy" sends input
        ' characters 0-1 to the day, 2-3 to the month and 4-5 to the year.
        For i = 0 To FormatoDataOra.Length - 1
            CarFormato = FormatoDataOra.Substring(i, 1)
            Parte = StrParte.Substring(i, 1)
            ' Separator and unknown format characters are skipped, so whatever the input holds in
            ' that slot is ignored. Uppercase M means month and lowercase m means minute; the
            ' other letters accept either case.
            Select Case CarFormato
                Case ":"
                    Continue For
                Case "/"
                    Continue For
                Case "."
                    Continue For
                Case "-"
                    Continue For

                Case " "
                    Continue For
                Case "d"
                    GoTo gGiorno
                Case "D"
gGiorno:
                    aD = aD & Parte
                    Continue For
                Case "M"
                    aM = aM & Parte
                    Continue For
                Case "y"
                    GoTo gAnno
                Case "Y"
gAnno:
                    aA = aA & Parte
                    Continue For
                Case "h"
                    GoTo gOra
                Case "H"
gOra:
                    oH = oH & Parte
                    Continue For
                Case "m"
                    oM = oM & Parte
                    Continue For
                Case "s"
                    GoTo gSecondi
                Case "S"
gSecondi:
                    oS = oS & Parte

                Case Else
                    Continue For
            End Select

        Next

        StrParte = aD & "/" & aM & "/" & aA
        ' Time is appended only when both an hour and a minute were found. Seconds are added only
        ' on top of those two.
        If oH <> "" And oM <> "" Then
            StrParte = StrParte + " " + oH + ":" + oM
            If oS <> "" Then
                StrParte = StrParte + ":" + oS
            End If
        End If

        ' CDate parses with the current culture, so the day/month/year order it expects comes from
        ' that culture, not from FormatoDataOra.
        Return CDate(StrParte)
    End Function
    
End Class
End Namespace
