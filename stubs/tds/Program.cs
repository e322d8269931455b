// Stands in for SQL Server: SQL Server cannot run here, so this small TDS 7.4 server on 127.0.0.1:1433
// answers Mono's System.Data.SqlClient (Session.cs: what the client sends and accepts)
// and hands each stored-procedure call (RPC) on to the PostgreSQL function of the same schema and name.
//
// Convention (database/ follows it; its header in database/10_comun.sql says it again in short):
// - Names: SQL Server `[Schema].[usp_Name]` (any case, with or without brackets; a leading database part is
//   dropped) is the PostgreSQL function `schema.usp_name` (unquoted identifiers, folded to lower case).
//   A name without a schema is looked up in any schema (dbo, then public first).
// - Parameters: PostgreSQL parameter name = SQL Server name without '@', lower-cased. The function is called in
//   named notation with only the parameters the client sent (others take the function's DEFAULT); each value is
//   converted to the type in the function's signature (CAST from its text form; bit is sent as '1'/'0').
//   A client parameter the function does not have is error 8145, an unknown function error 2812.
// - Results: a function that RETURNS TABLE / SETOF (non-refcursor) gives one result set. Otherwise results come
//   through OUT parameters, in declaration order: each OUT parameter of type refcursor is one result set (opened
//   by the function, FETCHed ALL by the stand-in); any other OUT/INOUT parameter is an output value handed back
//   to the client parameter of the same name; an OUT parameter named `return_value` (integer) is the procedure's
//   return status; an OUT parameter named `rows_affected` (integer) is the rows-affected count that
//   ExecuteNonQuery returns. A function returning void gives nothing (ExecuteNonQuery then sees -1).
//   (Also: a function with no OUT parameters returning one value gives it as a one-row result set; one returning
//   refcursor or SETOF refcursor gives each cursor as a result set.)
//   An output parameter the function does not give back keeps the value the client sent, as in SQL Server.
// - Table-valued parameters (SqlDbType.Structured with a DataTable) arrive as a `json` parameter: a JSON array of
//   objects keyed by the DataTable's column names (values as JSON strings, numbers, booleans or null; dates as
//   ISO strings, bytes as '\x..' hex strings). TDS never carries those names (SQL Server binds TVP columns by
//   position to the table type), so the stand-in reads them, in order, from the composite type
//   `tvp.<parameter name>` (e.g. CREATE TYPE tvp.comprobanteprepago AS (TipoComprobante text, ...)), which the
//   function can also use to read the array: json_populate_recordset(null::tvp.comprobanteprepago, p).
//   Columns past the type's attributes (or with no such type) are keyed Column1, Column2, ... by position.
// - Each call runs in a PostgreSQL transaction (the client's SqlTransaction if one is open, with a savepoint
//   around the call, else one of its own); a PostgreSQL error becomes an ERROR token (number 50000, class 16,
//   the message) and so a SqlException on the client.
// - Server: PostgreSQL on TDS_PG_HOST:TDS_PG_PORT (default 127.0.0.1:5432); the LOGIN7 user, password and
//   database (user and database lower-cased) are the PostgreSQL login; a failed login is error 18456.
//
// Environment: TDS_PORT (listen port, default 1433), TDS_PG_HOST, TDS_PG_PORT, TDS_TRACE=1 (log each call).
using System.Net;
using System.Net.Sockets;
using System.Text;

Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
int port = int.Parse(Environment.GetEnvironmentVariable("TDS_PORT") ?? "1433");
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.Error.WriteLine($"tds stand-in: 127.0.0.1:{port} -> PostgreSQL {Session.PgHost}:{Session.PgPort}");
while (true)
{
    var client = listener.AcceptTcpClient();
    new Thread(() => new Session(client).Run()) { IsBackground = true }.Start();
}
