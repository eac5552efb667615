''' <summary>
''' Edits one Lua script of the scripts table: an empty GGUID means a new script, any other value
''' the row with that gguid. Aggiorna copies TestoScript into the editor, and the tree built by
''' CaricaComandi lists commands from ElencoComandiLUA and fragments from FrammentiLUA, whose tag
''' text is inserted at the caret. Saving inserts a new row through NuovoScript or updates
''' body_script, then keeps the text in TestoScript and asks FM to reload its table.
''' </summary>
Public Class FScript
    ''' <summary>
    ''' Empty until the script is saved; NuovoScript then sets it, so later saves update instead of
    ''' inserting.
    ''' </summary>
    Public GGUID As String = ""
    Public TestoScript As String = ""

    Private Sub FScript_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Icon = My.Resources.logo_dn4
        ' The editor colours follow DarkModeLUA.
        If DarkModeLUA Then
            MemoEdit1.Properties.Appearance.BackColor = Color.FromArgb(30, 30, 30)
            MemoEdit1.Properties.Appearance.ForeColor = Color.Gainsboro
        Else
            MemoEdit1.Properties.Appearance.BackColor = Color.White
            MemoEdit1.Properties.Appearance.ForeColor = Color.Black
        End If
        ' An existing script only shows its name, a new one asks for it.
        TextBox1.Visible = (GGUID = "")
        CaricaComandi()
    End Sub

    Public Sub Aggiorna()
        MemoEdit1.Text = TestoScript
        TextBox1.Visible = (GGUID = "")
    End Sub

    Sub CaricaComandi()
        TreeView1.Nodes.Clear()
        ComandiLua("daemon")
        Dim Radice As TreeNode = TreeView1.Nodes.Add("Commands")
        For Each Oggetto As String In ElencoComandiLUA.Keys
            Dim Nodo As TreeNode = Radice.Nodes.Add(Oggetto)
            For Each Comando As TipComandoLua In ComandiLua(Oggetto)
                ' The tag holds the text to insert and the tooltip the description shown in Label2
                ' on selection.
                Nodo.Nodes.Add(New TreeNode(Comando.Comando) With {.Tag = Comando.Comando, .ToolTipText = Comando.Descrizione})
            Next
        Next
        Radice = TreeView1.Nodes.Add("Fragments")
        ' With FrammentiLUA Nothing the Fragments node stays empty.
        If Not IsNothing(FrammentiLUA) Then
            For Each Categoria As String In FrammentiLUA.Keys
                Dim Nodo As TreeNode = Radice.Nodes.Add(Categoria)
                For Each Frammento As DatFrammento In FrammentiLUA(Categoria)
                    ' A fragment node shows its description but its tag holds the body, so the
                    ' body is what is inserted.
                    Nodo.Nodes.Add(New TreeNode(Frammento.Descrizione) With {.Tag = Frammento.Corpo, .ToolTipText = Frammento.Descrizione})
                Next
            Next
        End If
    End Sub

    Private Sub TreeView1_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TreeView1.AfterSelect
        Label2.Text = e.Node.ToolTipText
    End Sub

    Private Sub TreeView1_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseDoubleClick
        ' Selecting first makes the insert use the double-clicked node, not the previous
        ' selection.
        TreeView1.SelectedNode = e.Node
        SimpleButton2_Click(sender, e)
    End Sub

    Private Sub SimpleButton2_Click(sender As Object, e As EventArgs) Handles SimpleButton2.Click
        ' Inserts the selected command or fragment at the caret.
        If IsNothing(TreeView1.SelectedNode) OrElse IsNothing(TreeView1.SelectedNode.Tag) Then Exit Sub
        Dim Testo As String = TreeView1.SelectedNode.Tag
        Dim Posizione As Integer = MemoEdit1.SelectionStart
        MemoEdit1.Text = MemoEdit1.Text.Insert(Posizione, Testo)
        ' Moves the caret past the new text: inserting 'print' at 10 leaves it at 15.
        MemoEdit1.SelectionStart = Posizione + Testo.Length
        MemoEdit1.ScrollToCaret()
    End Sub

    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Try
            If GGUID = "" Then
                If Not NuovoScript() Then Exit Sub
            Else
                Dim cmd As OleDb.OleDbCommand = CN.CreateCommand
                cmd.CommandText = "UPDATE scripts SET body_script=? WHERE gguid=?"
                cmd.Parameters.AddWithValue("?", MemoEdit1.Text)
                cmd.Parameters.AddWithValue("?", GGUID)
                cmd.ExecuteNonQuery()
            End If
            TestoScript = MemoEdit1.Text
            ' Reached only when the write succeeded; any database exception goes to the message
            ' box and leaves TestoScript unchanged.
            FM.CaricaTabella()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, NomeProgramma)
        End Try
    End Sub

    Function NuovoScript() As Boolean
        If Trim(TextBox1.Text) = "" Then
            MsgBox("Insert the script name", MsgBoxStyle.Exclamation, NomeProgramma)
            Return False
        End If
        ' A new script starts paused, every 5 minutes from now; the next date comes from the
        ' same calculation as the grid.
        Dim TB As DataTable = LeggiSQL("SELECT * FROM scripts WHERE gguid=''")
        Dim Riga As DataRow = TB.NewRow
        Riga("gguid") = Guid.NewGuid.ToString
        Riga("ind") = NuovoInd("scripts")
        Riga("name_script") = Trim(TextBox1.Text)
        Riga("body_script") = MemoEdit1.Text
        Riga("status") = "Pause"
        ' Round-tripping through the format drops the fractions of a second from Now.
        Riga("startdate") = CDate(Format(Now, "yyyy-MM-dd HH:mm:ss"))
        Riga("typestep") = "Minutes"
        Riga("step") = 5
        FM.RicalcolaRigaTempoRiga(Riga)

        Dim cmd As OleDb.OleDbCommand = CN.CreateCommand
        cmd.CommandText = "INSERT INTO scripts(gguid,ind,name_script,body_script,status,startdate,typestep,step,nextdate) VALUES (?,?,?,?,?,?,?,?,?)"
        ' Parameters are positional, so this list must follow the column order of the INSERT.
        For Each Campo As String In {"gguid", "ind", "name_script", "body_script", "status", "startdate", "typestep", "step", "nextdate"}
            cmd.Parameters.AddWithValue("?", Riga(Campo))
        Next
        cmd.ExecuteNonQuery()
        ' From now on the form edits the saved script.
        GGUID = Riga("gguid")
        Label1.Text = Riga("name_script")
        TextBox1.Visible = False
        Return True
    End Function
End Class
