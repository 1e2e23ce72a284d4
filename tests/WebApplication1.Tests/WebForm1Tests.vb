Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Xunit

' Starts the site with the README's start command on a free port, and stops it after the tests.
Public Class Site
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly host As Process

    Public Sub New()
        ' Binding port 0 makes the OS pick a free port, and the listener is stopped at once so
        ' that start.sh can bind the same port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Url = $"http://127.0.0.1:{port}/WebForm1.aspx"
        ' Five levels up from the test output folder (bin, configuration, target framework,
        ' project, tests) is where start.sh is expected.
        Dim root = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", ".."))
        host = Process.Start("bash", {Path.Combine(root, "start.sh"), port.ToString()})
        Using client As New HttpClient()
            ' Polls about once a second for up to 300 attempts and stops early if the host process
            ' has exited. A refused connection surfaces from .Result as an AggregateException and
            ' is retried, and so is a non-success status.
            For attempt = 1 To 300
                If host.HasExited Then Exit For
                Try
                    If client.GetAsync(Url).Result.IsSuccessStatusCode Then Return
                Catch ex As AggregateException
                End Try
                Threading.Thread.Sleep(1000)
            Next
        End Using
        ' When a constructor throws, no instance exists for xUnit to dispose, so the host is
        ' stopped here before throwing.
        Dispose()
        Throw New InvalidOperationException("The site did not answer at " & Url)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the bash process started above is signalled. The second WaitForExit also covers the
        ' case where it had already exited.
        If Not host.HasExited Then Process.Start("kill", host.Id.ToString()).WaitForExit()
        host.WaitForExit()
    End Sub
End Class

''' <summary>
''' With IClassFixture, xUnit builds one Site for this class, so all four tests share a single
''' running host.
''' </summary>
Public Class WebForm1Tests
    Implements IClassFixture(Of Site)

    Private ReadOnly site As Site

    Public Sub New(ByVal site As Site)
        Me.site = site
    End Sub

    <Fact>
    Public Sub FirstVisitShowsEachParentWithItsOwnChildren()
        AssertGrid(Visit(New HttpClient()))
    End Sub

    <Fact>
    Public Sub PostBackWithTheSessionShowsTheGrid()
        ' Reusing one client keeps its cookies, so the POST carries the session cookie from the
        ' GET.
        Dim client As New HttpClient()
        AssertGrid(PostBack(client, Visit(client)))
    End Sub

    <Fact>
    Public Sub PostBackWithoutTheSessionCookieRebuildsTheGrid()
        ' Each HttpClient has its own cookie store, so the POST sends the first page's fields
        ' without that visit's session cookie.
        AssertGrid(PostBack(New HttpClient(), Visit(New HttpClient())))
    End Sub

    <Fact>
    Public Sub NewVisitAfterAPostBackRebuildsTheGrid()
        Dim client As New HttpClient()
        PostBack(client, Visit(client))
        AssertGrid(Visit(client))
    End Sub

    Private Function Visit(ByVal client As HttpClient) As String
        Return Read(client.GetAsync(site.Url).Result)
    End Function

    ' Posts the form back with the page's hidden fields, as the browser does.
    Private Function PostBack(ByVal client As HttpClient, ByVal page As String) As String
        ' The pattern only matches hidden inputs written with attributes in the order type, name,
        ' id, value. The values are HTML-decoded so they are posted as raw text.
        Dim fields = Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""").
            Select(Function(m) KeyValuePair.Create(m.Groups(1).Value, WebUtility.HtmlDecode(m.Groups(2).Value)))
        ' Without __VIEWSTATE the request would not exercise the postback path.
        Assert.Contains(fields, Function(f) f.Key = "__VIEWSTATE")
        Return Read(client.PostAsync(site.Url, New FormUrlEncodedContent(fields)).Result)
    End Function

    Private Shared Function Read(ByVal response As HttpResponseMessage) As String
        Dim page = response.Content.ReadAsStringAsync().Result
        ' The page body is used as the failure message, so a server error page shows up in the
        ' test output.
        Assert.True(response.IsSuccessStatusCode, page)
        Return page
    End Function

    ' Parents 1 to 10, each followed by a nested table of its own 10 children: ids keep counting
    ' across parents and skip one between them (1 to 10 under parent 1, 12 to 21 under parent 2).
    Private Shared Sub AssertGrid(ByVal page As String)
        Dim start = page.IndexOf("<div id=""whdg"">")
        Assert.True(start >= 0, page)
        ' Cutting at the first "</div>" works only while the grid renders no inner div.
        ' XElement.Parse also needs the markup to be well-formed XML.
        Dim grid = XElement.Parse(page.Substring(start, page.IndexOf("</div>", start) + "</div>".Length - start))
        Dim rows = grid.Element("table").Elements("tr").ToList()
        Assert.Equal({"id", "code", "nom", "HasHours"}, rows(0).Elements("th").Select(Function(c) c.Value))
        ' The 21 rows are one header, then for each of the 10 parents its data row at index 2p-1
        ' and its nested-table row at 2p.
        Assert.Equal(21, rows.Count)
        ' The same rule applies to parents and child positions: HasHours is "1" only for numbers 1
        ' and 9.
        Dim hours = Function(n As Integer) If(n = 1 OrElse n = 9, "1", "0")
        Dim childId = 0
        For parent = 1 To 10
            ' For example, parent 3 is row 5 with cells "3", "103", "Parent 3", "0".
            Assert.Equal({CStr(parent), CStr(100 + parent), "Parent " & parent, hours(parent)}, rows(2 * parent - 1).Elements("td").Select(Function(c) c.Value))
            Dim children = rows(2 * parent).Element("td").Element("table").Elements("tr").ToList()
            Assert.Equal({"id", "ref_WBS_Niv1_ID", "code", "nom", "HasHours"}, children(0).Elements("th").Select(Function(c) c.Value))
            ' The 11 rows are one header plus ten children.
            Assert.Equal(11, children.Count)
            For child = 1 To 10
                childId += 1
                Assert.Equal({CStr(childId), CStr(parent), CStr(100 + child), "Child " & child, hours(child)}, children(child).Elements("td").Select(Function(c) c.Value))
            Next
            ' This skips one id between parents: parent 2's first child gets id 12 and code 101.
            childId += 1
        Next
    End Sub
End Class
