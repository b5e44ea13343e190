' Stand-in for the mods' HTTP update service, which cannot be reached here. It serves the zips of
' one folder on 127.0.0.1:
'   GET /updates/retrieve/?mod[0]=<identifier>  update info of <folder>/<identifier>.zip, or []
'   GET /download/latest/<identifier>           that zip
' Run: dotnet run --project stubs/UpdateServer -- <folder> [port]
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Start opens the HttpListener and runs Serve on a background task, which handles one request at a
''' time: Answer writes the body, status 500 is set when Answer throws, and then the response is
''' closed. Dispose closes the listener, which ends that loop. Both routes go through ZipPath, which
''' returns Nothing for an empty name or one with folder parts, and the info route recomputes the
''' zip's hash with HashZip on each request.
''' </summary>
Public Class UpdateServer
    Implements IDisposable

    Private ReadOnly Folder As String
    Private ReadOnly Listener As New HttpListener

    Public Sub New(folder As String, port As Integer)
        Me.Folder = folder
        Me.Port = port
        Listener.Prefixes.Add($"http://127.0.0.1:{port}/")
    End Sub

    Public ReadOnly Property Port As Integer

    Public Sub Start()
        Listener.Start()
        Task.Run(AddressOf Serve)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub

    Private Async Function Serve() As Task
        Do While Listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = Await Listener.GetContextAsync()
            Catch ex As Exception When Not Listener.IsListening
                Exit Do
            End Try
            Try
                Answer(context)
            Catch ex As Exception
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Function

    Private Sub Answer(context As HttpListenerContext)
        Dim request = context.Request
        Dim response = context.Response
        Dim download As String = Nothing
        Dim body As Byte()

        If request.Url.AbsolutePath.StartsWith("/download/latest/") Then
            download = ZipPath(Uri.UnescapeDataString(request.Url.AbsolutePath.Substring("/download/latest/".Length)))
        End If

        If request.HttpMethod = "GET" AndAlso request.Url.AbsolutePath = "/updates/retrieve/" Then
            Dim identifier As String = request.QueryString("mod[0]")
            Dim zip As String = ZipPath(identifier)
            Dim json As String = "[]"
            If zip IsNot Nothing Then
                json = JsonSerializer.Serialize(New Dictionary(Of String, Dictionary(Of String, String)) From {
                    {"1", New Dictionary(Of String, String) From {
                        {"ident", identifier},
                        {"hash", HashZip(zip)},
                        {"download_url", $"http://127.0.0.1:{Port}/download/latest/{Uri.EscapeDataString(identifier)}"}}}})
            End If
            response.ContentType = "application/json"
            body = Encoding.UTF8.GetBytes(json)
        ElseIf request.HttpMethod = "GET" AndAlso download IsNot Nothing Then
            response.ContentType = "application/zip"
            body = File.ReadAllBytes(download)
        Else
            response.StatusCode = 404
            body = Array.Empty(Of Byte)()
        End If

        response.ContentLength64 = body.Length
        response.OutputStream.Write(body, 0, body.Length)
    End Sub

    ''' <summary>The zip of an identifier, or Nothing when the folder has none.</summary>
    Private Function ZipPath(identifier As String) As String
        If String.IsNullOrEmpty(identifier) OrElse identifier <> Path.GetFileName(identifier) Then Return Nothing
        Dim zip As String = Path.Combine(Folder, identifier & ".zip")
        Return If(File.Exists(zip), zip, Nothing)
    End Function

    ''' <summary>
    ''' The game's hash of what the zip installs: SHA-256 of the joined SHA-256 texts of its files,
    ''' ordered by lower-cased path. Under one top folder that is the folder's hash, and for a zip of
    ''' one file that file's hash.
    ''' </summary>
    Public Shared Function HashZip(zip As String) As String
        Using archive = ZipFile.OpenRead(zip)
            Dim joined As New StringBuilder
            For Each entry In archive.Entries.Where(Function(x) x.Name <> "").OrderBy(Function(x) x.FullName.ToLowerInvariant(), StringComparer.Ordinal)
                Using stream = entry.Open()
                    joined.Append(HashStream(stream))
                End Using
            Next
            Return HashStream(New MemoryStream(Encoding.UTF8.GetBytes(joined.ToString())))
        End Using
    End Function

    Private Shared Function HashStream(stream As Stream) As String
        Return Convert.ToHexString(SHA256.HashData(stream)).ToLowerInvariant()
    End Function
End Class

Public Module Program
    Public Sub Main(args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("Usage: UpdateServer <folder> [port]")
            Environment.Exit(2)
        End If
        Dim port As Integer = If(args.Length > 1, Integer.Parse(args(1)), 8080)
        Using server As New UpdateServer(Path.GetFullPath(args(0)), port)
            server.Start()
            Console.WriteLine($"Serving {args(0)} on http://127.0.0.1:{port}/ ; press Enter to stop.")
            Console.ReadLine()
        End Using
    End Sub
End Module
