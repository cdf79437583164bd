' Stand-in for the public web site whose Date header part 005 reads in GetInternetDate and
' GetInternetTime (the part's InternetTimeSite setting points at it): it answers every request with
' a Date header holding its clock, the machine's own unless a time is set.
Imports System.Net

Public Class DateSite

    Public Const DefaultUrl As String = "http://localhost:8095/"

    ''' <summary>The time the Date header gives; Nothing for the current time.</summary>
    Public Property FixedTime As DateTimeOffset?
    Private listener As HttpListener

    Public Shared Function Start(url As String) As DateSite
        Dim site As New DateSite()
        site.listener = ServeHttp(url,
            Function(body, response)
                Dim time As DateTimeOffset = If(site.FixedTime, DateTimeOffset.UtcNow)
                response.Headers("Date") = time.UtcDateTime.ToString("r")
                Return ""
            End Function)
        Return site
    End Function

    Public Sub [Stop]()
        listener.Close()
    End Sub

End Class
