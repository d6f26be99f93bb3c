// Stand-in for SQL Server 2017, not SQL Server itself, on PostgreSQL (database wawi, made afresh from
// wawi.sql beside this file by stubs/start).
//   serve                              TDS on 127.0.0.1:1433 for the client of 001_ADONET
//   exec <assembly> <routine> [args]   calls a CLR routine of 003_part or 004_part ("NULL" gives Null)
switch (args.FirstOrDefault())
{
    case "serve": Tds.Serve(Host.PgText); break;
    case "exec" when args.Length > 2: Host.Exec(args[1], args[2], args[3..], Console.Out); break;
    default: Console.Error.WriteLine("usage: SqlServer serve | exec <assembly> <routine> [args...]"); return 1;
}
return 0;
