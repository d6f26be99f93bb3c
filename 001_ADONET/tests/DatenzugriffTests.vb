Imports System.Data.SqlClient
Imports Xunit

' Books through Datenzugriff against the stand-in for SQL Server, which stubs/start must have started.
Public Class DatenzugriffTests
    Private Const Verbindung As String = "server=127.0.0.1;database=wawi;User ID=wawi;Password=wawi"

    Public Sub New()
        ' xUnit builds a new instance for each test, so before every test the application setting
        ' is pointed at the same database the helper below uses.
        Global.ADONET.My.MySettings.Default("wawiConnectionString") = Verbindung
    End Sub

    ''' <summary>
    ''' Opens a fresh connection per call and binds both key parameters; for a DELETE, ExecuteScalar
    ''' has no row to return, so the result only matters for the SELECTs.
    ''' </summary>
    Private Shared Function Ausfuehren(sql As String, artikel As Integer, lager As Short) As Object
        Using con As New SqlConnection(Verbindung)
            con.Open()
            Dim cmd As New SqlCommand(sql, con)
            cmd.Parameters.AddWithValue("@artikel", artikel)
            cmd.Parameters.AddWithValue("@lager", lager)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub BuchungMitSelectFuegtEinUndAendertDann()
        ' Removing the row first makes the first booking meet an absent key, whatever earlier runs
        ' left.
        Ausfuehren("DELETE FROM dbo.lagerstand WHERE artnr = @artikel AND lagnr = @lager", 910001, 7)
        Dim ok As Short
        Datenzugriff.LagerbuchungSelect(910001, 7, 5, ok)
        ' The first booking on the emptied key must report 2; the second on the same key must
        ' report 1.
        Assert.Equal(2S, ok)
        Datenzugriff.LagerbuchungSelect(910001, 7, 10, ok)
        Assert.Equal(1S, ok)
        ' 5 + 10 = 15.
        Assert.Equal(15, Ausfuehren("SELECT menge FROM dbo.lagerstand WHERE artnr = @artikel AND lagnr = @lager", 910001, 7))
    End Sub

    <Fact>
    Public Sub BuchungMitOutputMeldetErfolg()
        Ausfuehren("DELETE FROM dbo.lagerstand WHERE artnr = @artikel AND lagnr = @lager", 910002, 8)
        Dim ok As Short
        Datenzugriff.LagerbuchungAufruf(910002, 8, 4, ok)
        Assert.True(ok > 0)
        ' Resetting keeps the next assertion from passing on the previous call's value.
        ok = 0
        Datenzugriff.LagerbuchungAufruf(910002, 8, -1, ok)
        Assert.True(ok > 0)
        ' 4 + (-1) = 3.
        Assert.Equal(3, Ausfuehren("SELECT menge FROM dbo.lagerstand WHERE artnr = @artikel AND lagnr = @lager", 910002, 8))
    End Sub
End Class
