// Stand-in for Microsoft SQL Server, which can't be had here. It speaks TDS 7.4 as the managed
// SqlClient sends it, on 127.0.0.1 at the port given on the command line (default 1433), and
// hands every statement to PostgreSQL through Npgsql: the login opens a PostgreSQL connection to
// the database named by Initial Catalog with the login's user and password.
using System.Net;
using System.Net.Sockets;
using System.Text;

Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
int port = args.Length > 0 ? int.Parse(args[0]) : 1433;
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
while (true)
{
    var client = await listener.AcceptTcpClientAsync();
    _ = Task.Run(() => new SqlServerStandIn.Session(client).Run());
}
