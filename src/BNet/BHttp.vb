Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Http

Namespace BNet
''' <summary>
''' Richiamo metodi https per post/get/
''' </summary>
''' <remarks></remarks>
Public Class BHttp
    '
    Public Shared Client As New HttpClient()
    ''' <summary>
    ''' An empty or Nothing url returns the text "Url empty" instead of throwing. Nothing else here
    ''' is caught, so a malformed url or an error HTTP status (WebException from GetResponse)
    ''' reaches the caller.
    ''' </summary>
    Public Shared Function Request(ByVal url As String, ByVal method As String, ByVal contentType As String, ByVal header As NameValueCollection, ByVal data As String, Optional ByVal proxyAddress As String = "") As String
        Dim Result As String = ""
        Dim httpReq As HttpWebRequest = Nothing
        If url = "" Then Return "Url empty"
        httpReq = DirectCast(WebRequest.Create(url), HttpWebRequest)
        httpReq.Method = method
        If contentType <> "" Then
            httpReq.ContentType = contentType
        End If
        If header IsNot Nothing Then
            httpReq.Headers.Add(header)
        End If
        If proxyAddress <> "" Then
            Dim proxy As IWebProxy = New WebProxy(proxyAddress)
            ' The proxy gets an empty NetworkCredential, not the process's default credentials.
            proxy.Credentials = New NetworkCredential()
            httpReq.Proxy = proxy
        End If
        'Se data é vuoto Lascio un messaggio vuoto altrimenti da errore.
        If data <> "" Then
            Using stream As New StreamWriter(httpReq.GetRequestStream())
                stream.Write(data)
            End Using
        End If
        'Read Response
        Using resp As WebResponse = httpReq.GetResponse()
            Using stream As New StreamReader(resp.GetResponseStream())
                Result = stream.ReadToEnd()
            End Using
        End Using
        Return Result
    End Function
    ''' <summary>
    ''' Richiamo metodo Post
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Post(ByVal url As String, ByVal Parameters As String) As String
        ' Parameters is written as is, so it must already be form-encoded, for example "a=1&b=2".
        Return Request(url, "POST", "application/x-www-form-urlencoded", Nothing, Parameters)
    End Function
    ''' <summary>
    ''' Legge qualsiasi contenuto e lo restituisce in modalitá testo
    ''' application/x-www-form-urlencoded
    ''' </summary>
    ''' <param name="Url"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BGet(ByVal Url As String) As String
        Dim Header As New NameValueCollection
        Header.Add("Accept-Language", "en-US")
        ' Data is Nothing, so no request body is written.
        Return Request(Url, "GET", "application/x-www-form-urlencoded", Header, Nothing)
    End Function
    ''' <summary>
    ''' Sostituzione request per Richiesta certificati SSL
    ''' </summary>
    ''' <param name="url"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Async Function BDelete(ByVal url As String) As Threading.Tasks.Task(Of String)
        Try
            ' Result blocks until the DELETE response arrives. An error status throws, as in
            ' Request, so it gives Nothing like any other exception.
            Return Await BHttp.Client.DeleteAsync(url).Result.EnsureSuccessStatusCode().Content.ReadAsStringAsync
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
End Namespace
