// Stand-in for SQL Server 2017, not SQL Server itself. `serve` speaks TDS on 127.0.0.1:1433 and hands
// each statement on to PostgreSQL (database wawi, made afresh from wawi.sql beside this file by stubs/start).
const string Pg = "Host=127.0.0.1;Database=wawi;Username=wawi;Password=wawi";

switch (args.FirstOrDefault())
{
    case "serve": Tds.Serve(Pg); break;
    default: Console.Error.WriteLine("usage: SqlServer serve"); return 1;
}
return 0;
