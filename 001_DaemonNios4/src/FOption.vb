''' <summary>
''' Edits the database folder and the SalvaFileInDB flag: the form shows both shared values, the
''' browse button starts the dialog at the typed path, and saving writes them back through
''' SalvaSettaggi before closing.
''' </summary>
Public Class FOption

    Private Sub FOption_Load(sender As Object, e As EventArgs) Handles Me.Load
        TextBox1.Text = PercorsoDataBase
        CheckBox1.Checked = SalvaFileInDB
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        FolderBrowserDialog1.SelectedPath = TextBox1.Text
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            TextBox1.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        ' PercorsoDataBase keeps the final separator it has at start.
        PercorsoDataBase = Trim(TextBox1.Text)
        ' For example C:\Data becomes C:\Data\, while C:\Data/ stays as it is.
        If Not PercorsoDataBase.EndsWith("\") And Not PercorsoDataBase.EndsWith("/") Then PercorsoDataBase &= "\"
        SalvaFileInDB = CheckBox1.Checked
        SalvaSettaggi()
        Me.Close()
    End Sub
End Class
