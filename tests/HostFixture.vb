Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Xunit

''' <summary>A copy of the site on a fresh database loaded from data.sql, served by host/start.sh on loopback.</summary>
Public Class HostFixture
    Implements IDisposable

    ''' <summary>
    ''' Fixed loopback port that is passed to the start script and used for every request.
    ''' </summary>
    Public Const Port As Integer = 18931
    ''' <summary>
    ''' A unique temporary folder for each fixture, so the copied site and its database never clash
    ''' with another run.
    ''' </summary>
    Public ReadOnly Site As String = Path.Combine(Path.GetTempPath(), "disbill-site-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly host As Process
    ''' <summary>
    ''' The template as first copied, so that UseTemplate always starts from it and markers from
    ''' earlier tests do not pile up.
    ''' </summary>
    Private ReadOnly template As String

    Public Shared ReadOnly Property RepoRoot As String
        Get
            Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
            ' Walks up from the test binary's folder until it finds host/start.sh, and the
            ' trailing slash is trimmed so GetDirectoryName really moves up a level.
            Do Until File.Exists(Path.Combine(dir, "host", "start.sh"))
                dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
            Loop
            Return dir
        End Get
    End Property

    Public Sub New()
        ' Builds a fresh site copy without build output, an old database or an old log, then
        ' creates the database by feeding the schema followed by the test data into sqlite3.
        Run("cp -r '" & RepoRoot & "/src' '" & Site & "' && rm -rf '" & Site & "/obj' '" & Site & "/App_Data/hospital.db' '" & Site & "/App_Data/app.log'" &
            " && cat '" & Site & "/App_Data/schema.sql' '" & RepoRoot & "/tests/data.sql' | sqlite3 '" & Site & "/App_Data/hospital.db'")
        template = File.ReadAllText(TemplatePath)
        host = Process.Start(New ProcessStartInfo("bash", "'" & RepoRoot & "/host/start.sh' " & Port & " '" & Site & "'") With {.UseShellExecute = False})
        ' Polls up to 120 times at 500 ms, about one minute, until the page answers; any
        ' WebException counts as not ready yet.
        For i As Integer = 1 To 120
            Try
                Using client As New WebClient()
                    client.DownloadString("http://127.0.0.1:" & Port & "/printdisbill.aspx")
                End Using
                Exit For
            Catch ex As WebException
                Threading.Thread.Sleep(500)
            End Try
        Next
    End Sub

    Public ReadOnly Property TemplatePath As String
        Get
            Return Path.Combine(Site, "Html", "PrintDisbillhtml.htm")
        End Get
    End Property

    Public ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(Site, "App_Data", "app.log")
            ' Gives an empty string until the site first writes its log, so before-and-after
            ' comparisons work when nothing was logged.
            Return IIf(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        End Get
    End Property

    ''' <summary>The summary bill template with the given markers and extra lines added to its head.</summary>
    Public Sub UseTemplate(ByVal extra As String)
        ' The markers and extra markup are inserted directly after the charset meta tag in the
        ' head.
        File.WriteAllText(TemplatePath, template.Replace("<meta charset=""utf-8"" />", "<meta charset=""utf-8"" />" & extra))
    End Sub

    Public Function Sql(ByVal query As String) As String
        ' The query is wrapped in double quotes so that SQL string literals in single quotes pass
        ' through, and the trim lets a single value compare directly with "1".
        Return Run("sqlite3 '" & Site & "/App_Data/hospital.db' """ & query & """").Trim()
    End Function

    ''' <summary>Requests the page through the API with the Session that the portal would sign.</summary>
    Public Function Api(ByVal query As String, ByVal slno As String, ByVal ipno As String, Optional ByVal hoCode As String = "H01") As Reply
        Dim session As String
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes("YOUR_API_SESSION_KEY"))
            ' The session is the lowercase hex HMAC-SHA256 of the serial number followed by the IP
            ' number, computed with the same key string the site checks against.
            session = BitConverter.ToString(hmac.ComputeHash(Encoding.UTF8.GetBytes(slno & ipno))).Replace("-", "").ToLower()
        End Using
        Return GetPage(query & "&slno=" & slno & "&IpNo=" & ipno & "&API=Y&HoCode=" & hoCode & "&Session=" & session)
    End Function

    Public Function GetPage(ByVal query As String) As Reply
        Using client As New WebClient()
            Dim reply As New Reply With {.Body = client.DownloadData("http://127.0.0.1:" & Port & "/printdisbill.aspx?" & query)}
            reply.ContentType = client.ResponseHeaders("Content-Type")
            reply.Disposition = client.ResponseHeaders("content-disposition")
            ' PDFs are written to one fixed file, overwritten on each call, and converted with
            ' pdftotext -layout so columns keep their spacing for the tests' regexes.
            If reply.ContentType = "application/pdf" Then
                Dim pdf As String = Path.Combine(Site, "reply.pdf")
                File.WriteAllBytes(pdf, reply.Body)
                reply.Text = Run("pdftotext -layout '" & pdf & "' -")
            Else
                reply.Text = Encoding.UTF8.GetString(reply.Body)
            End If
            Return reply
        End Using
    End Function

    Private Shared Function Run(ByVal command As String) As String
        ' Backslashes and double quotes are escaped so that the whole command reaches bash -c as a
        ' single argument.
        Dim p As Process = Process.Start(New ProcessStartInfo("bash", "-c " & """" & command.Replace("\", "\\").Replace("""", "\""") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the server by process id, waits up to ten seconds, then deletes the site copy.
        Run("kill -TERM " & host.Id)
        host.WaitForExit(10000)
        Directory.Delete(Site, True)
    End Sub
End Class

''' <summary>
''' Text holds the pdftotext output for PDF replies and the UTF-8 decoded body otherwise.
''' </summary>
Public Class Reply
    Public Body As Byte()
    Public ContentType As String
    Public Disposition As String
    Public Text As String
End Class

''' <summary>
''' Classes tagged "Host" share one HostFixture, and xUnit runs them one after another rather than
''' in parallel.
''' </summary>
<CollectionDefinition("Host")>
Public Class HostCollection
    Implements ICollectionFixture(Of HostFixture)
End Class
