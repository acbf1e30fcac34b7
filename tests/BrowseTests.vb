Public Class BrowseTests
    <Fact>
    Public Sub BrowseOpensInTheRememberedFolderAndRemembersTheChoice()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        File.WriteAllText(Path.Combine(folder, "earlier.csv"), "")
        File.WriteAllText(Path.Combine(folder, "chosen.csv"), "")
        Dim ini = Path.Combine(Path.GetDirectoryName(GetType(RalroRel.AppendMaterialLibraryForm).Assembly.Location), "Setup.ini")
        Dim shipped = File.ReadAllText(ini)
        File.WriteAllText(ini, shipped.Replace("[Setting]", "[Setting]" & vbLf & "MaterialPath=" & Path.Combine(folder, "earlier.csv")))
        Try
            Dim chosen As String = Nothing
            Dim driver As New FormDriver()
            ' A bare file name: the dialog finds it only when it has opened in the remembered folder.
            driver.Files.Enqueue("chosen.csv")
            driver.Run(Sub()
                           Using window As New RalroRel.AppendMaterialLibraryForm()
                               window.Show()
                               CType(window.Controls("Button1"), Button).PerformClick()
                               chosen = window.Controls("TextBox1").Text
                           End Using
                       End Sub)

            ' The dialog joins its folder and the name with the form's backslash, which MONO_IOMAP reads.
            Assert.Equal(Path.Combine(folder, "chosen.csv"), chosen.Replace("\", "/"))
            Assert.Contains("MaterialPath=" & chosen, File.ReadAllLines(ini))
            Assert.Contains("1=Category;カテゴリ", File.ReadAllLines(ini))
        Finally
            File.WriteAllText(ini, shipped)
        End Try
    End Sub
End Class
