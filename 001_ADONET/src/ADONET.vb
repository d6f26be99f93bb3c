Public Class ADONET

    ''' <summary>
    ''' Checks the fields in order and stops at the first empty one, putting focus there. Only when
    ''' all three are filled does the booking run.
    ''' </summary>
    Private Sub btn_proz_select_Click(sender As Object, e As EventArgs) Handles btn_proz_select.Click

        ' alle Eingaben überprüfen und Eingabefehler abfangen
        If txt_artikel.Text = "" Then
            MessageBox.Show("Geben Sie eine Artikelnummer ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_artikel.Focus()
        ElseIf txt_lager.Text = "" Then
            MessageBox.Show("Geben Sie eine Lagernummer ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_lager.Focus()
        ElseIf txt_stk.Text = "" Then
            MessageBox.Show("Geben Sie bitte eine Menge ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_stk.Focus()
        Else
            ' alle wichtigen Variablen deklarieren
            Dim ArtikelNr As Integer = txt_artikel.Text
            ' The text converts implicitly on assignment, so a warehouse number must fit a Short
            ' (-32768 to 32767). Input such as "40000" or non-numeric text throws here, since only
            ' empty fields are rejected above.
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
        If txt_artikel.Text = "" Then
            MessageBox.Show("Geben Sie eine Artikelnummer ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_artikel.Focus()
        ElseIf txt_lager.Text = "" Then
            MessageBox.Show("Geben Sie eine Lagernummer ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_lager.Focus()
        ElseIf txt_stk.Text = "" Then
            MessageBox.Show("Geben Sie bitte eine Menge ein!",
                            "Eingabefehler",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            txt_stk.Focus()
        Else
            ' alle wichtigen Variablen deklarieren
            Dim ArtikelNr As Integer = txt_artikel.Text
            ' As in the SELECT handler, LagerNr must fit a Short and all three fields must hold
            ' whole numbers, or the conversion throws before the procedure runs.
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
