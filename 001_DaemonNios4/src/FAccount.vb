''' <summary>
''' Shows the usernames of the accounts table and adds an account through Login, which gets the
''' trimmed e-mail and the raw password. A successful login clears the password box and reloads the
''' list; a failed one shows MessaggioErrore.
''' </summary>
Public Class FAccount

    Private Sub FAccount_Load(sender As Object, e As EventArgs) Handles Me.Load
        CaricaAccount()
    End Sub

    Sub CaricaAccount()
        ListBox1.Items.Clear()
        Dim TB As DataTable = LeggiSQL("SELECT username FROM accounts ORDER BY username")
        ' If the query gives Nothing the list simply stays empty.
        If IsNothing(TB) Then Exit Sub
        For Each Riga As DataRow In TB.Rows
            ListBox1.Items.Add(Riga("username").ToString)
        Next
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        If Trim(TextBox1.Text) = "" Or TextBox2.Text = "" Then
            MsgBox("Insert e-mail and password", MsgBoxStyle.Exclamation, NomeProgramma)
            Exit Sub
        End If
        If Login(Trim(TextBox1.Text), TextBox2.Text) Then
            TextBox2.Text = ""
            CaricaAccount()
        Else
            MsgBox(MessaggioErrore, MsgBoxStyle.Exclamation, NomeProgramma)
        End If
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        Me.Close()
    End Sub
End Class
