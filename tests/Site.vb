Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' Starts a fresh copy of the site folder with the README's start command on a free port, and
''' drives Default.aspx as a browser would: a GET, then postbacks that send the form's hidden fields.
''' </summary>
Public Class Site
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "classdemo-" & Guid.NewGuid().ToString("N"))
    Public Page As String
    Private ReadOnly url As String
    Private ReadOnly server As Process
    Private ReadOnly client As New HttpClient With {.Timeout = TimeSpan.FromMinutes(2)}

    Public Sub New(Optional dbText As String = Nothing)
        Dim root As String = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "start.sh"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Directory.CreateDirectory(Path.Combine(Folder, "bin"))
        File.Copy(Path.Combine(root, "src", "Default.aspx"), Path.Combine(Folder, "Default.aspx"))
        For Each f In Directory.GetFiles(Path.Combine(root, "src", "bin"))
            File.Copy(f, Path.Combine(Folder, "bin", Path.GetFileName(f)))
        Next
        If (dbText IsNot Nothing) Then File.WriteAllText(Path.Combine(Folder, "classdemo.db"), dbText)

        Dim port As Integer = FreePort()
        url = "http://127.0.0.1:" & port & "/Default.aspx"
        server = Process.Start("bash", {Path.Combine(root, "start.sh"), port.ToString(), Folder})
        For i = 1 To 240
            Try
                [Get]()
                Return
            Catch ex As HttpRequestException
                Threading.Thread.Sleep(500)
            End Try
        Next
        Dispose()
        Throw New TimeoutException("the site did not start at " & url)
    End Sub

    ' The start command takes the port for nginx and the next one for the FastCGI server.
    Private Shared Function FreePort() As Integer
        Do
            Dim first As New TcpListener(IPAddress.Loopback, 0)
            first.Start()
            Dim port As Integer = CType(first.LocalEndpoint, IPEndPoint).Port
            Try
                Dim second As New TcpListener(IPAddress.Loopback, port + 1)
                second.Start()
                second.Stop()
                Return port
            Catch ex As SocketException
            Finally
                first.Stop()
            End Try
        Loop
    End Function

    Public Function [Get]() As String
        Page = client.GetStringAsync(url).GetAwaiter().GetResult()
        Return Page
    End Function

    ''' <summary>Posts the form back with __EVENTTARGET set to target, and the given name, value pairs.</summary>
    Public Function Post(target As String, ParamArray fields() As String) As String
        Dim form = Regex.Matches(Page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""").
            ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        form("__EVENTTARGET") = target
        For i = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Page = client.PostAsync(url, New FormUrlEncodedContent(form)).GetAwaiter().GetResult().EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
        Return Page
    End Function

    ''' <summary>The full name of the grid's input with this ID (on the row that has one), or "".</summary>
    Public Function Name(id As String, Optional index As Integer = 0) As String
        Dim found = Regex.Matches(Page, "name=""(dgX\$ctl\d+\$" & id & ")""")
        Return If(index < found.Count, found(index).Groups(1).Value, "")
    End Function

    Public Function Value(id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Page, "value=""([^""]*)"" name=""" & Regex.Escape(Name(id))).Groups(1).Value)
    End Function

    ''' <summary>The postback target of the index-th link showing this text, or "".</summary>
    Public Function Link(text As String, Optional index As Integer = 0) As String
        Dim found = Regex.Matches(Page, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">" & text & "</a>")
        Return If(index < found.Count, found(index).Groups(1).Value, "")
    End Function

    Public Function Message() As String
        Return Regex.Match(Page, "<span class=""(?:msg|err)"">(.*?)</span>").Groups(1).Value
    End Function

    ''' <summary>"Last First Date" for each row that shows a person, in the order shown.</summary>
    Public Function People() As List(Of String)
        Dim grid As String = Page.Substring(Page.IndexOf("id=""dgX"""))
        Return Regex.Matches(grid, "<tr>(.*?)</tr>", RegexOptions.Singleline).
            Select(Function(row) Regex.Matches(row.Value, "<td[^>]*>(.*?)</td>").Select(Function(c) c.Groups(1).Value).ToList()).
            Where(Function(cells) cells.Count = 5 AndAlso cells(3).Contains(">Edit</a>")).
            Select(Function(cells) String.Join(" ", cells.Take(3)).Trim()).ToList()
    End Function

    Public Function Log() As String
        Return File.ReadAllText(Path.Combine(Folder, "_adp_err.log"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", server.Id.ToString()).WaitForExit()
        server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub

End Class
