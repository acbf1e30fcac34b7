' The Setup.ini beside the program, which the form reads. Edit writes a changed copy for the length
' of a body, then puts the shipped text back.
Friend Module SetupIni
    Public ReadOnly Location As String = Path.Combine(Path.GetDirectoryName(GetType(RalroRel.AppendMaterialLibraryForm).Assembly.Location), "Setup.ini")

    Public Sub Edit(change As Func(Of String, String), body As Action)
        Dim shipped = File.ReadAllText(Location)
        File.WriteAllText(Location, change(shipped))
        Try
            body()
        Finally
            File.WriteAllText(Location, shipped)
        End Try
    End Sub
End Module
