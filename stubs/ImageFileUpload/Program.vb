' Stand-in for the user's server page ImageFileUpload/Default.aspx, which the app's upload
' button posts each photo to. It saves the body of each POST, the JPEG itself, under the name
' given in ?filename=, in a folder.
' Usage: dotnet run --project stubs/ImageFileUpload [address] [folder]
Imports System.IO
Imports System.Net

Module Program
    Sub Main(args As String())
        Dim address As String = If(args.Length > 0, args(0), "http://localhost:8080")
        Dim folder As String = If(args.Length > 1, args(1), "uploads")
        Directory.CreateDirectory(folder)

        Dim listener As New HttpListener()
        listener.Prefixes.Add(address.TrimEnd("/"c) & "/")
        listener.Start()
        Console.WriteLine("Listening at " & address)

        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim request As HttpListenerRequest = context.Request
            Dim fileName As String = request.QueryString("filename")
            If request.HttpMethod = "POST" AndAlso request.Url.AbsolutePath = "/ImageFileUpload/Default.aspx" _
                AndAlso Not String.IsNullOrEmpty(fileName) Then
                Dim filePath As String = Path.Combine(folder, Path.GetFileName(fileName))
                Using output As FileStream = File.Create(filePath)
                    request.InputStream.CopyTo(output)
                End Using
                Console.WriteLine("Saved " & filePath)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub
End Module
