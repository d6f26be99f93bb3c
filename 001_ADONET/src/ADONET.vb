Public Class ADONET

    ''' <summary>
    ''' Checks the fields in order and stops at the first one that is empty or holds no whole number
    ''' of its type, putting focus there. Only when all three hold numbers does the booking run.
    ''' </summary>
    Private Sub btn_proz_select_Click(sender As Object, e As EventArgs) Handles btn_proz_select.Click

        ' alle Eingaben überprüfen und Eingabefehler abfangen
        If Not Integer.TryParse(txt_artikel.Text, Nothing) Then
            MessageBox.Show("Geben Sie eine Artikelnummer ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_artikel.Focus()
        ElseIf Not Short.TryParse(txt_lager.Text, Nothing) Then
            MessageBox.Show("Geben Sie eine Lagernummer ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_lager.Focus()
        ElseIf Not Integer.TryParse(txt_stk.Text, Nothing) Then
            MessageBox.Show("Geben Sie bitte eine Menge ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_stk.Focus()
        Else
            ' alle wichtigen Variablen deklarieren
            Dim ArtikelNr As Integer = txt_artikel.Text
            ' The checks above let through only whole numbers that fit, so the text converts here.
            Dim LagerNr As Short = txt_lager.Text
            Dim Menge As Integer = txt_stk.Text
            ' Starts at 0, which both result checks treat as failure.
            Dim ReturnValue As Short

            ' Stored Procedure aufrufen
            LagerbuchungSelect(ArtikelNr, LagerNr, Menge, ReturnValue)

            ' Ergebnis überprüfen
            Select Case ReturnValue
                ' 1 means an existing record was updated and 2 a new one inserted. Any other value
                ' is reported as failure.
                Case 1
                    MessageBox.Show("Buchung erfolgreich! (Update)",
                "Lagerbuchung",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
                Case 2
                    MessageBox.Show("Buchung erfolgreich! (Insert)",
                "Lagerbuchung",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
                Case Else
                    MessageBox.Show("Buchung nicht erfolgreich!",
               "Fehler",
               MessageBoxButtons.OK,
               MessageBoxIcon.Error)
            End Select
        End If

    End Sub

    Private Sub btn_proz_output_Click(sender As Object, e As EventArgs) Handles btn_proz_output.Click

        ' alle Eingaben überprüfen und Eingabefehler abfangen
        If Not Integer.TryParse(txt_artikel.Text, Nothing) Then
            MessageBox.Show("Geben Sie eine Artikelnummer ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_artikel.Focus()
        ElseIf Not Short.TryParse(txt_lager.Text, Nothing) Then
            MessageBox.Show("Geben Sie eine Lagernummer ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_lager.Focus()
        ElseIf Not Integer.TryParse(txt_stk.Text, Nothing) Then
            MessageBox.Show("Geben Sie bitte eine Menge ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_stk.Focus()
        Else
            ' alle wichtigen Variablen deklarieren
            Dim ArtikelNr As Integer = txt_artikel.Text
            ' As in the SELECT handler, the checks above let through only whole numbers that fit.
            Dim LagerNr As Short = txt_lager.Text
            Dim Menge As Integer = txt_stk.Text
            Dim ReturnValue As Short

            ' Stored Procedure aufrufen
            LagerbuchungAufruf(ArtikelNr, LagerNr, Menge, ReturnValue)

            ' Ergebnis überprüfen
            If ReturnValue > 0 Then
                ' Any positive value counts as success, so this path does not tell update from
                ' insert.
                MessageBox.Show("Buchung erfolgreich!",
                "Lagerbuchung",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)

            Else
                MessageBox.Show("Buchung nicht erfolgreich!",
               "Fehler",
               MessageBoxButtons.OK,
               MessageBoxIcon.Error)
            End If
        End If


    End Sub

    Private Sub ADONET_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

End Class
