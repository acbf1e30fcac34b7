''' <summary>
''' Drives the form's 実行 button from start to finish inside a temporary folder, which Dispose
''' deletes. Execute writes the CSV, fills the path box, picks the mode and clicks the button
''' through FormDriver. FormDriver answers the save dialog with a library path and collects the text
''' of each message box. Materials flattens the resulting library XML into comparable lines.
''' WriteLibrary seeds a UTF-16 library for the append and refusal cases.
''' </summary>
Public Class ExecuteTests
    Implements IDisposable
    ''' <summary>
    ''' Category and material name must come first, in that order, because the theory's swapped
    ''' header is refused. The four property columns come out as EX, NUXY, GXY and DENS in the order
    ''' written here.
    ''' </summary>
    Private Const Header As String = "カテゴリ,材料名,弾性係数,ポアソン比,せん断弾性係数,質量密度"
    Private Const Done As String = "登録が完了しました。"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts with an empty folder. That is
    ''' why the .bak checks can expect exactly zero or one file.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Private ReadOnly library As String = Path.Combine(folder, "materials.sldmat")

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive, so it also removes the CSV and any backups a run left behind.
        Directory.Delete(folder, True)
    End Sub

    ' Writes the CSV (none when Nothing), puts its path in the form's box, picks the mode and clicks
    ' 実行, answering the file dialog with the library's path. Returns the messages shown.
    Private Function Execute(csv As String, append As Boolean, Optional target As String = Nothing) As List(Of String)
        ' The name is fixed, so a call with csv Nothing points the form at a file that does not
        ' exist.
        Dim csvPath = Path.Combine(folder, "materials.csv")
        If csv IsNot Nothing Then File.WriteAllText(csvPath, csv & vbLf)
        Dim driver As New FormDriver()
        ' The single queued name answers the one save dialog. Target overrides it only for the
        ' standard-name checks.
        driver.Files.Enqueue(If(target, library))
        driver.Run(Sub()
                       Using window As New RalroRel.AppendMaterialLibraryForm()
                           window.Show()
                           window.Controls("TextBox1").Text = csvPath
                           ' Per WindowTests, RadioButton1 is the new-library mode and
                           ' RadioButton2 is the append mode.
                           CType(window.Controls(If(append, "RadioButton2", "RadioButton1")), RadioButton).Checked = True
                           CType(window.Controls("Button2"), Button).PerformClick()
                       End Using
                   End Sub)
        ' Run joins the STA thread before returning, so the list already holds every message
        ' shown.
        Return driver.Messages
    End Function

    ' One line a material: category/name, then each property element's name=value.
    Private Function Materials() As String()
        ' Each material becomes one line, for example "鋼/S45C EX=2.05e11 NUXY=0.29 DENS=7840".
        ' Lines follow document order, so the assertions also check where materials were placed.
        Return XDocument.Load(library).Root.<classification>.SelectMany(
            Function(category) category.<material>.Select(
                Function(material) category.@name & "/" & material.@name & String.Concat(
                    material.<physicalproperties>.Elements().Select(Function(value) " " & value.Name.LocalName & "=" & value.@value)))).ToArray()
    End Function

    Private Sub WriteLibrary(content As String, Optional target As String = Nothing)
        ' Encoding.Unicode writes the FF FE byte-order mark, which matches the UTF-16 declaration.
        ' The content must end with its own CrLf.
        File.WriteAllText(If(target, library), "<?xml version=""1.0"" encoding=""UTF-16""?>" & vbCrLf & "<materials>" & vbCrLf & content & "</materials>" & vbCrLf, Encoding.Unicode)
    End Sub

    <Fact>
    Public Sub NewLibraryHoldsEachCategoryWithItsMaterials()
        ' A file that is not XML already sits at the target, which shows that new mode replaces
        ' the file rather than reading it.
        File.WriteAllText(library, "old")
        ' S45C leaves its shear-modulus cell empty, and the expected line for it has no GXY
        ' element.
        Dim messages = Execute(Header & vbLf & "鋼,SS400,2.06e11,0.3,7.9e10,7850" & vbLf & "鋼,S45C,2.05e11,0.29,,7840" & vbLf & "アルミ,A5052,7.0e10,0.33,2.6e10,2680", False)

        ' FF FE is the UTF-16 little-endian byte-order mark.
        Assert.Equal({&HFF, &HFE}, File.ReadAllBytes(library).Take(2).Select(Function(b) CInt(b)))
        Assert.Equal({"鋼/SS400 EX=2.06e11 NUXY=0.3 GXY=7.9e10 DENS=7850",
                      "鋼/S45C EX=2.05e11 NUXY=0.29 DENS=7840",
                      "アルミ/A5052 EX=7.0e10 NUXY=0.33 GXY=2.6e10 DENS=2680"}, Materials())
        ' The displayname attribute carries the CSV header text of that column.
        Assert.Equal("せん断弾性係数", XDocument.Load(library)...<GXY>.First().@displayname)
        ' Only the last message is checked, and Trim removes any padding around it.
        Assert.Equal(Done & vbNewLine & vbNewLine & "　保存先：" & vbNewLine & library, messages.Last().Trim())
    End Sub

    <Fact>
    Public Sub AppendAddsAfterItsCategoryAndSkipsWhatIsThere()
        ' Seeding in new mode gives the library the categories 鋼 and アルミ.
        Execute(Header & vbLf & "鋼,SS400,2.06e11,0.3,7.9e10,7850" & vbLf & "アルミ,A5052,7.0e10,0.33,2.6e10,2680", False)
        Dim before = File.ReadAllBytes(library)
        ' SM490 is new to 鋼. The second SS400 under 鋼 repeats an existing name, so its 1,1,1,1
        ' values are dropped. アルミ/SS400 is accepted because its category differs. 樹脂 is a category
        ' the library lacks.
        Dim messages = Execute(Header & vbLf & "鋼,SM490,2.06e11,0.3,7.9e10,7850" & vbLf & "鋼,SS400,1,1,1,1" & vbLf & "アルミ,SS400,7.0e10,0.33,,2680" & vbLf & "樹脂,POM,3e9,,,1410", True)

        Dim backup = Assert.Single(Directory.GetFiles(folder, "*.bak"))
        ' The backup keeps the library's stem, adds an underscore and 14 digits, and keeps the
        ' original extension before .bak.
        Assert.Matches("/materials_\d{14}\.sldmat\.bak$", backup)
        ' The backup is a byte-for-byte copy of the library as it was before the append.
        Assert.Equal(before, File.ReadAllBytes(backup))
        ' Each new material lands after the last one of its category, and the new category 樹脂 goes
        ' at the end.
        Assert.Equal({"鋼/SS400 EX=2.06e11 NUXY=0.3 GXY=7.9e10 DENS=7850",
                      "鋼/SM490 EX=2.06e11 NUXY=0.3 GXY=7.9e10 DENS=7850",
                      "アルミ/A5052 EX=7.0e10 NUXY=0.33 GXY=2.6e10 DENS=2680",
                      "アルミ/SS400 EX=7.0e10 NUXY=0.33 DENS=2680",
                      "樹脂/POM EX=3e9 DENS=1410"}, Materials())
        Assert.Contains(Done, Assert.Single(messages))
    End Sub

    <Fact>
    Public Sub ChecksOnTheChosenFilesStopTheRun()
        Dim csv = Header & vbLf & "鋼,SS400,2.06e11,0.3,7.9e10,7850"
        ' With no CSV written, the run stops before any dialog opens, so only this one message
        ' appears.
        Assert.StartsWith("材料データファイルが見つかりません", Assert.Single(Execute(Nothing, False)))

        Dim standard = Path.Combine(folder, "SOLIDWORKS Materials.sldmat")
        ' Giving the standard library's file name is refused in new mode, and the next line
        ' confirms no file was created.
        Assert.StartsWith("標準の材料ライブラリと同じファイル名です。", Assert.Single(Execute(csv, False, standard)))
        Assert.False(File.Exists(standard))
        WriteLibrary("<classification name=""鋼""></classification>" & vbCrLf, standard)
        ' Append mode is refused for that name too, even when the file exists and holds a
        ' category.
        Assert.StartsWith("標準の材料ライブラリには追加できません。", Assert.Single(Execute(csv, True, standard)))

        ' A library whose root holds no classification is refused for appending.
        WriteLibrary("")
        Dim before = File.ReadAllBytes(library)
        Assert.StartsWith("このファイルには追加できません。", Assert.Single(Execute(csv, True)))
        ' No backup and no byte changes show the refusal comes before the library is copied or
        ' written.
        Assert.Empty(Directory.GetFiles(folder, "*.bak"))
        Assert.Equal(before, File.ReadAllBytes(library))
    End Sub

    <Fact>
    Public Sub AFailedRunLeavesTheLibraryAsItWasAndSaysSo()
        WriteLibrary("<classification name=""鋼""></classification>" & vbCrLf)
        Dim before = File.ReadAllBytes(library)
        ' With [Titlename] cut after its 26th entry, the column loop reads past the last column.
        SetupIni.Edit(Function(shipped) shipped.Remove(shipped.IndexOf("27=")),
            Sub() Assert.StartsWith("登録を中止しました。", Assert.Single(Execute(Header & vbLf & "鋼,SS400,2.06e11,0.3,7.9e10,7850", True))))
        ' Even when the run aborts partway through the columns, the library keeps its original
        ' bytes.
        Assert.Equal(before, File.ReadAllBytes(library))
    End Sub

    ''' <summary>
    ''' The expected messages count data rows from the first row after the header, so 2e11x on S45C
    ''' is reported as row 2. The two-column CSV aborts the run rather than getting its own check.
    ''' </summary>
    <Theory>
    <InlineData("材料名,カテゴリ,弾性係数" & vbLf & "SS400,鋼,2e11", "必須項目が所定の列にありません。")>
    <InlineData("カテゴリ,材料名" & vbLf & "鋼,SS400", "登録を中止しました。")>
    <InlineData("カテゴリ,材料名,弾性係数" & vbLf & "鋼,,2e11", "最適なCSVデータではありません。")>
    <InlineData("カテゴリ,材料名,弾性係数" & vbLf & "鋼,SS400,2e11" & vbLf & "鋼,S45C,2e11x", "場所:   2行目のEX" & vbNewLine & "　　　値:   2e11x")>
    <InlineData("カテゴリ,材料名,弾性係数" & vbLf & "鋼,|SS400,2e11", "1行目のMaterialNameは　|　 禁則文字が含まれています。")>
    <InlineData("カテゴリ,材料名,弾性係数" & vbLf & "鋼,SS400,2e11" & vbLf & "鋼,SS400,2e11", "鋼:SS400カテゴリとマテリアル名は重複している為、")>
    Public Sub ChecksOnTheCsvStopTheRunBeforeTheLibraryChanges(csv As String, message As String)
        ' The seeded 鋼 category makes append mode acceptable, so any refusal must come from the
        ' CSV.
        WriteLibrary("<classification name=""鋼""></classification>" & vbCrLf)
        Dim before = File.ReadAllBytes(library)

        Assert.Contains(message, Assert.Single(Execute(csv, True)))
        Assert.Equal(before, File.ReadAllBytes(library))
    End Sub
End Class
