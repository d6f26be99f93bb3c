/*
 * Lists a temporary folder with one three-byte file and one subfolder through the 004_part
 * procedures. It also drives the uploads trigger through Host.Dml and checks both the printed
 * outcome and the row left afterwards.
 */
using Npgsql;
using Xunit;

// Folder listings and the trigger uploads_ins through the stand-in's exec and DML paths against
// PostgreSQL, which stubs/start must have started.
public class Tests
{
    /// <summary>
    /// The field initializer runs before the static constructor, so the folder exists when its two
    /// entries are written.
    /// </summary>
    static readonly string Ordner = Directory.CreateTempSubdirectory("ordner").FullName;

    static Tests()
    {
        // Three characters of ASCII text make the groesse of 3 that the listings expect.
        File.WriteAllText(Path.Combine(Ordner, "plan.pdf"), "abc");
        Directory.CreateDirectory(Path.Combine(Ordner, "kunde7"));
    }

    static string Run(Action<TextWriter> call)
    {
        var output = new StringWriter();
        call(output);
        return output.ToString();
    }

    static object Sql(string sql, object id = null)
    {
        using var pg = new NpgsqlConnection(Host.PgText);
        pg.Open();
        using var command = new NpgsqlCommand(sql, pg);
        command.Parameters.AddWithValue("id", id ?? DBNull.Value);
        return command.ExecuteScalar();
    }

    [Theory]
    [InlineData("sp_ordnerinhalt", "", "", "objektname\nplan.pdf\n")]
    [InlineData("sp_ordnerinhalt2", "", "", "objektname\tgroesse\tist_ordner\nplan.pdf\t3\tFalse\nkunde7\tNULL\tTrue\n")]
    [InlineData("sp_ordnerinhalt3", "", "1 0", "objektname\tgroesse\tist_ordner\nplan.pdf\t3\tFalse\n")]
    [InlineData("sp_ordnerinhalt3", "", "0 1", "objektname\tgroesse\tist_ordner\nkunde7\tNULL\tTrue\n")]
    [InlineData("sp_ordnerinhalt2", "fehlt", "", "objektname\tgroesse\tist_ordner\n")]
    public void OrdnerinhaltListet(string routine, string unterordner, string auswahl, string erwartet)
    {
        // The folder path goes first, then the optional flags. "fehlt" names a subfolder that is
        // never created, so only the header is expected.
        var args = new[] { Path.Combine(Ordner, unterordner) }.Concat(auswahl.Split(' ', StringSplitOptions.RemoveEmptyEntries));
        Assert.Equal(erwartet, Run(o => Host.Exec("004_part", routine, args.ToArray(), o)));
    }

    [Fact]
    public void EinfuegenRolltHierZurueck()
    {
        Assert.Equal("The transaction ended in the trigger. The batch has been aborted.\n",
            Run(o => Host.Dml("insert", "uploads", ["datei=trigger-test.pdf", "kunde=930001"], o)));
        // No row may remain, because the rollback in the trigger undid the insert.
        Assert.Equal(0L, Sql("SELECT count(*) FROM dbo.uploads WHERE kunde = 930001"));
    }

    [Theory]
    [InlineData("update", "bemerkung=geprueft", "(1 rows affected)\n")]
    [InlineData("update", "kunde=930003", "The transaction ended in the trigger. The batch has been aborted.\n")]
    [InlineData("delete", "", "The transaction ended in the trigger. The batch has been aborted.\n")]
    public void AendernUndLoeschen(string verb, string paar, string erwartet)
    {
        // The row is inserted directly, not through Host.Dml, so no CLR trigger is called for it.
        var id = Sql("INSERT INTO dbo.uploads (datei, kunde) VALUES ('trigger-test.pdf', 930002) RETURNING id");
        string Zeile() => (string)Sql("SELECT concat_ws('|', datei, kunde, bemerkung) FROM dbo.uploads WHERE id = @id", id);
        var vorher = Zeile();
        // Empty pairs are dropped, so delete gets only the id.
        Assert.Equal(erwartet, Run(o => Host.Dml(verb, "uploads", new[] { $"id={id}", paar }.Where(p => p != "").ToArray(), o)));
        // Only the accepted update changes the row. A rejected update or delete must leave it as
        // it was read before.
        Assert.Equal(erwartet.StartsWith("(1") ? "trigger-test.pdf|930002|geprueft" : vorher, Zeile());
    }
}
