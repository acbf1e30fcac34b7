Public Class BrowseTests
    <Fact>
    Public Sub BrowseOpensInTheRememberedFolderAndRemembersTheChoice()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        File.WriteAllText(Path.Combine(folder, "earlier.csv"), "")
        File.WriteAllText(Path.Combine(folder, "chosen.csv"), "")
        SetupIni.Edit(Function(shipped) shipped.Replace("[Setting]", "[Setting]" & vbLf & "MaterialPath=" & Path.Combine(folder, "earlier.csv")),
            Sub()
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
                Assert.Contains("MaterialPath=" & chosen, File.ReadAllLines(SetupIni.Location))
                Assert.Contains("1=Category;カテゴリ", File.ReadAllLines(SetupIni.Location))
            End Sub)
    End Sub
End Class
