' Stand-in for the daemon's update program (the real installer can't be had): started from the
' daemon's tempupdate folder, it only records that it ran, appending the time and its arguments to
' update_ran.txt next to itself.
Module Program
    Sub Main(args As String())
        Dim Cartella As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        IO.File.AppendAllText(IO.Path.Combine(Cartella, "update_ran.txt"), Now.ToString("s") & " " & String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
