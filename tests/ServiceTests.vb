Imports System.IO
Imports System.Net
Imports System.Xml
Imports Xunit

''' <summary>
''' Runs ./start.sh for the tests over HTTP and stops it with a TERM once they are done.
''' </summary>
Public Class StartedService
    Implements IDisposable

    Public Const Url As String = "http://127.0.0.1:8080/service.asmx"
    Private ReadOnly Server As Process

    ''' <summary>
    ''' Polls the service once a second for up to 120 tries. Any WebException, including an HTTP
    ''' error reply, counts as not ready. After the last try the constructor returns anyway and
    ''' leaves failures to the tests.
    ''' </summary>
    Public Sub New()
        Server = Process.Start(New ProcessStartInfo("bash", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../start.sh")) With {.UseShellExecute = False})
        For i = 1 To 120
            Try
                WebRequest.Create(Url).GetResponse().Close()
                Exit For
            Catch ex As WebException
                Threading.Thread.Sleep(1000)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill with no signal option sends TERM to the bash process started above; the second wait
        ' lets it exit before the fixture is gone.
        Process.Start("kill", Server.Id.ToString).WaitForExit()
        Server.WaitForExit()
    End Sub
End Class

Public Class ServiceTests
    Implements IClassFixture(Of StartedService)

    ''' <summary>
    ''' xUnit makes a new ServiceTests for each test, so this container and the session cookie it
    ''' keeps span only the Post calls of one test.
    ''' </summary>
    Private ReadOnly Cookies As New CookieContainer()

    ''' <summary>
    ''' POSTs a form to service.asmx/method and returns the status and the text of the reply's XML.
    ''' </summary>
    Private Function Post(ByVal method As String, ByVal form As String) As Tuple(Of HttpStatusCode, String)
        Dim request = CType(WebRequest.Create(StartedService.Url & "/" & method), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        request.CookieContainer = Cookies
        Using body = New StreamWriter(request.GetRequestStream())
            body.Write(form)
        End Using
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            Return Tuple.Create(CType(ex.Response, HttpWebResponse).StatusCode, "")
        End Try
        Using response
            Dim reply As New XmlDocument()
            reply.Load(response.GetResponseStream())
            Return Tuple.Create(response.StatusCode, reply.DocumentElement.InnerText)
        End Using
    End Function

    <Fact>
    Public Sub GeoPointReturnsAllOutWithTheGridFigures()
        Dim reply = Post("GeoPoint", "Datum=WGS84_LF&x=23.7&y=37.97&z=100&n=0")
        Assert.Equal(HttpStatusCode.OK, reply.Item1)
        Assert.Contains("X : 473501.11", reply.Item2)
        Assert.Contains("Y : 4202241.35", reply.Item2)
    End Sub

    <Fact>
    Public Sub GeoPointWithANorthingBeyondThePoleIsAnError()
        Assert.Equal(HttpStatusCode.InternalServerError, Post("GeoPoint", "Datum=EGSA87_XYH&x=500000&y=10200000&z=0&n=0").Item1)
    End Sub

    <Fact>
    Public Sub GetServerTimeIsTheServersClock()
        ' The reply text is read as an XML dateTime in local time; the service runs on this
        ' machine, so a minute either way allows for the round trip.
        Dim serverTime = XmlConvert.ToDateTime(Post("GetServerTime", "").Item2, XmlDateTimeSerializationMode.Local)
        Assert.InRange(serverTime, DateTime.Now.AddMinutes(-1), DateTime.Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub SessionDataReturnsTheValueStoredByTheCallBefore()
        ' Each call stores newVal in the session and returns what was there before, so the second
        ' call sees first only if the cookie from the first call is sent back.
        Assert.Equal("Session was empty", Post("SessionData", "newVal=first").Item2)
        Assert.Equal("first", Post("SessionData", "newVal=second").Item2)
    End Sub

End Class
