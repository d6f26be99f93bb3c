/*
 * Runs routines of 003_part through Host.Exec, compares their printed output as text, and reads
 * the resulting rows straight from PostgreSQL. Each booking case first deletes its own article
 * number, so cases start without stock rows and share none.
 */
using System.Globalization;
using Npgsql;
using Xunit;

// Calls the routines through the stand-in's exec against PostgreSQL, which stubs/start must have started.
public class RoutinenTests
{
    static string Exec(string routine, string args)
    {
        var output = new StringWriter();
        // Empty entries are dropped, so an empty rest adds no argument.
        Host.Exec("003_part", routine, args.Split(' ', StringSplitOptions.RemoveEmptyEntries), output);
        return output.ToString();
    }

    /// <summary>
    /// A fresh connection per call sees only what a routine committed.
    /// </summary>
    static object Sql(string sql, int artikel)
    {
        using var pg = new NpgsqlConnection(Host.PgText);
        pg.Open();
        using var command = new NpgsqlCommand(sql, pg);
        command.Parameters.AddWithValue("artikel", artikel);
        return command.ExecuteScalar();
    }

    [Theory]
    [InlineData("sp_lagerbuchung_clr_output", 920001, "0", "@anzahl = {0}\n")]
    [InlineData("sp_lagerbuchung_clr_select", 920002, "", "Ergebnis\n{0}\n")]
    [InlineData("sp_lagerbuchung_clr_return", 920003, "", "return: {0}\n")]
    [InlineData("sp_lagerbuchung_clr_print", 920004, "", "{0}\n")]
    [InlineData("sp_lagerbuchung_clr_kombi", 920005, "0 1", "Ergebnis\n{0}\n@anzahl = {0}\n")]
    public void BuchungMeldetAnzahl(string routine, int artikel, string rest, string format)
    {
        Sql("DELETE FROM dbo.lagerstand WHERE artnr = @artikel", artikel);
        Assert.Equal(string.Format(format, 1), Exec(routine, $"{artikel} 3 5 {rest}"));
        Assert.Equal(string.Format(format, 1), Exec(routine, $"{artikel} 3 7 {rest}"));
        // Bookings of 5 and 7 on lagnr 3 land in one row: 5 + 7 = 12.
        Assert.Equal(12, Sql("SELECT menge FROM dbo.lagerstand WHERE artnr = @artikel AND lagnr = 3", artikel));
        // A NULL quantity on lagnr 4 is reported as -1 and must leave the article with a single
        // row in all.
        Assert.Equal(string.Format(format, -1), Exec(routine, $"{artikel} 4 NULL {rest}"));
        Assert.Equal(1L, Sql("SELECT count(*) FROM dbo.lagerstand WHERE artnr = @artikel", artikel));
    }

    [Theory]
    [InlineData("hallo", "", "return: Hallo, ich komme aus der CLR ;-)\n")]
    [InlineData("fn_neg_zahl", "1.234,50-", "return: -1234,50\n")]
    [InlineData("fn_neg_zahl", "5", "return: 5,00\n")]
    [InlineData("fn_neg_zahl", "NULL", "return: NULL\n")]
    [InlineData("fn_mail_ok", "kunde@example.de", "return: True\n")]
    [InlineData("fn_mail_ok", "kunde.example.de", "return: False\n")]
    [InlineData("fn_liste", "a NULL b c", "a;b;c\n")]
    [InlineData("fn_liste", "NULL NULL", "NULL\n")]
    public void FunktionGibtWert(string routine, string args, string erwartet)
    {
        // The German culture gives the decimal comma that the fn_neg_zahl cases expect, and it
        // stays set on this thread afterwards.
        CultureInfo.CurrentCulture = new CultureInfo("de-DE");
        Assert.Equal(erwartet, Exec(routine, args));
    }
}
