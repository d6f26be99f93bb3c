' Two shared procedures pass an article, store and quantity to SQL Server stored procedures and
' return a status through the ByRef ok argument. The first reads the status from the first column
' of the first returned row. The second reads it from an OUTPUT parameter. Each call opens its own
' connection from the application setting and shows any error in a message box, leaving ok at the
' caller's value.
Imports System.Data.SqlClient


Public Class Datenzugriff
    Public Shared Sub LagerbuchungSelect(ByVal artikel As Integer, ByVal lager As Short, ByVal stk As Integer, ByRef ok As Short)

        Dim con As New SqlConnection
        Dim conStr As String = My.Settings.wawiConnectionString
        Dim cmdStr As String = "EXEC dbo.sp_lagerbuchung_select @artikel, @lager, @stk"
        Try
            con.ConnectionString = conStr
            con.Open()
            Dim cmd As New SqlCommand(cmdStr, con)
            cmd.Parameters.AddWithValue("@artikel", artikel)
            cmd.Parameters.AddWithValue("@lager", lager)
            cmd.Parameters.AddWithValue("@stk", stk)

            Dim rd As SqlDataReader = cmd.ExecuteReader
            rd.Read()
            ' Column 0 of the single row read becomes the status.
            ok = CShort(rd(0))
            rd.Close()
            cmd.Dispose()
            con.Close()

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Datenzugriffsfehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            ' Runs on an error too, so the connection goes back to the pool.
            con.Close()
        End Try
    End Sub


    Public Shared Sub LagerbuchungAufruf(ByVal artikel As Integer, ByVal lager As Short, ByVal stk As Integer, ByRef ok As Short)

        Dim con As New SqlConnection
        Dim conStr As String = My.Settings.wawiConnectionString
        Dim cmdStr As String = "EXEC dbo.sp_lagerbuchung_aufruf @artikel, @lager, @stk, @ok OUTPUT"
        Try
            con.ConnectionString = conStr
            con.Open()
            Dim cmd As New SqlCommand(cmdStr, con)
            cmd.Parameters.AddWithValue("@artikel", artikel)
            cmd.Parameters.AddWithValue("@lager", lager)
            cmd.Parameters.AddWithValue("@stk", stk)
            ' The initial 0 only makes AddWithValue infer an integer type. The Output direction
            ' below lets the procedure overwrite it.
            cmd.Parameters.AddWithValue("@ok", 0)
            cmd.Parameters("@ok").Direction = ParameterDirection.Output
            cmd.ExecuteNonQuery()
            ' The output value is only filled in once ExecuteNonQuery has returned.
            ok = CShort(cmd.Parameters("@ok").Value)
            cmd.Dispose()
            con.Close()

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Datenzugriffsfehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            ' Runs on an error too, so the connection goes back to the pool.
            con.Close()
        End Try
    End Sub

End Class
