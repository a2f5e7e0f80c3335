// Stand-in for the program's update server, http://updates.example/app/, which cannot be reached here.
// It listens on 127.0.0.1 as the HTTP proxy that the program is started with (http_proxy) and answers
// a GET of http://updates.example/app/NAME with the file NAME of the folder it serves; the address
// of the folder itself answers with the names of its files, and anything else with 404.
// Usage: dotnet stubs/UpdateServer/bin/UpdateServer.dll FOLDER [PORT]   (port 8080 when none is given)
using System.Net;
using System.Net.Sockets;
using System.Text;

string folder = Path.GetFullPath(args.Length > 0 ? args[0] : ".");
int port = args.Length > 1 ? int.Parse(args[1]) : 8080;
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"Update server stand-in on 127.0.0.1:{port}: http://updates.example/app/ is {folder}");
while (true)
{
    TcpClient client = listener.AcceptTcpClient();
    // One thread a request: the program keeps a response open while it asks for the file again.
    _ = Task.Run(() => Answer(client));
}

void Answer(TcpClient client)
{
    using (client)
    using (NetworkStream stream = client.GetStream())
    {
        // "GET http://updates.example/app/IntegracionContable.rar HTTP/1.1", then the headers up to a blank line.
        var reader = new StreamReader(stream, Encoding.ASCII);
        string[] request = (reader.ReadLine() ?? "").Split(' ');
        while (!string.IsNullOrEmpty(reader.ReadLine())) { }
        string path = request.Length > 1 ? Uri.UnescapeDataString(new Uri(new Uri("http://updates.example/"), request[1]).AbsolutePath) : "";
        string file = path.StartsWith("/app/") ? Path.Combine(folder, Path.GetFileName(path)) : "";
        byte[] body = null;
        if (File.Exists(file)) body = File.ReadAllBytes(file);
        else if (path == "/app/" && Directory.Exists(folder))
            body = Encoding.UTF8.GetBytes(string.Join("\n", Directory.GetFiles(folder).Select(Path.GetFileName)) + "\n");
        string head = $"HTTP/1.1 {(body == null ? "404 Not Found" : "200 OK")}\r\nContent-Length: {body?.Length ?? 0}\r\nConnection: close\r\n\r\n";
        stream.Write(Encoding.ASCII.GetBytes(head));
        if (body != null) stream.Write(body);
    }
}
