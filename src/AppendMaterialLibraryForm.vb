' Imports a CSV of material data into a .sldmat XML material library, either a new file built from
' a fixed skeleton or an existing user library that is first copied to a backup. Button1 picks the
' CSV and remembers its path in Setup.ini beside the executable, and Button2 does the import.
' Button2 maps CSV headers to internal names through the Titlename section of that ini and loads
' the whole CSV into the grid A. It then validates the grid, using BlankCellCheck and IllegalChar
' for the blank, character and number checks. Finally it handles one data row per pass: it rereads
' the library, finds its classification and material lines, inserts text into a StringBuilder and
' rewrites the file.
Imports System.Text
Imports System.IO

Public Class AppendMaterialLibraryForm

    ''' <summary>
    ''' Holds the folder used as the CSV dialog's starting point, then the chosen CSV path, which
    ''' Button1 writes back to Setting/MaterialPath; the next click reduces it to its folder again.
    ''' </summary>
    Friend MyExPathRec As String = Nothing
    ''' <summary>
    ''' Tab used to indent every generated XML line; the minus-3 offset in Button2 counts on exactly
    ''' one such character before &lt;/classification&gt;.
    ''' </summary>
    Friend T As String = vbTab
    ''' <summary>
    ''' Full path of Setup.ini, set in the Load handler, so the button handlers rely on the form
    ''' having loaded before they run.
    ''' </summary>
    Friend iniFile As String = Nothing
    Friend AppPath As String = Nothing
    ''' <summary>
    ''' Target library chosen in Button2; the same file is reread and rewritten once for every CSV
    ''' data row.
    ''' </summary>
    Friend Sldmatpath As String = Nothing
    ''' <summary>
    ''' CSV taken from TextBox1 and read twice by TextFieldParser, once to count records and once to
    ''' fill A.
    ''' </summary>
    Friend CsvPath As String = Nothing
    ''' <summary>
    ''' Lowercased names of the standard libraries; Button2 lowercases the chosen file name with
    ''' LCase and refuses to create or append to any of these three.
    ''' </summary>
    Private Const SystemFileName_1 As String = "solidworks materials.sldmat"
    Private Const SystemFileName_2 As String = "solidworks din materials.sldmat"
    Private Const SystemFileName_3 As String = "sustainability extras.sldmat"

    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles Button3.Click
        Me.Close()
    End Sub

    Private Sub AppendMaterialLibraryForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' The executable's folder anchors both Setup.ini and the default starting folder for the
        ' CSV dialog.
        AppPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        iniFile = AppPath + "\Setup.ini"
    End Sub

    ''' <summary>
    ''' Lets the user pick the CSV. The remembered path is cut to its folder: a stored
    ''' D:\data\mat.csv gives D:\data\, and the default AppPath plus a backslash comes back as
    ''' AppPath plus one backslash, because GetDirectoryName drops only the trailing separator. A
    ''' folder that no longer exists falls back to c:\. Any exception is swallowed, and TextBox1
    ''' keeps its old text.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim defaultPath As String = "c:\"
        Dim buf As StringBuilder = New StringBuilder(255)

        ' The 255-character buffer caps the path read back; the default is used when the key or
        ' the file is missing.
        GetPrivateProfileString("Setting", "MaterialPath", AppPath + "\", buf, buf.Capacity, iniFile)
        MyExPathRec = buf.ToString

        Try
            If Not (MyExPathRec Is Nothing Or MyExPathRec = "") Then
                MyExPathRec = Path.GetDirectoryName(MyExPathRec)
                MyExPathRec = MyExPathRec + "\"
            End If
            If Not Directory.Exists(MyExPathRec) Then
                MyExPathRec = defaultPath
            End If

            Dim sFilter As String = Nothing
            sFilter = "CSVファイル (*.csv)|*.csv"

            OpenFileDialog1.Title = "ファイル参照"
            OpenFileDialog1.Filter = sFilter
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.InitialDirectory = MyExPathRec

            ' Only an OK result changes TextBox1 and the ini entry; cancelling keeps the earlier
            ' CSV path.
            If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                TextBox1.Text = OpenFileDialog1.FileName
                MyExPathRec = TextBox1.Text
                '「ツールのプロパティ」のiniファイルへ転記
                Call WritePrivateProfileString("Setting", "MaterialPath", MyExPathRec, iniFile)
            End If

        Catch ex As Exception
            Exit Try
        End Try

    End Sub

    '■実行
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Runs the import. The target is chosen and backed up (append) or deleted (new) before any
        ' CSV check. So a CSV rejected later still leaves a backup file in append mode, and in
        ' new-library mode the old file is already gone. Up to the main loop, every Exit Sub
        ' leaves existing library content as it was.
        Dim NewLibraryFlag As Boolean = Nothing                      'チェックボックス
        Dim BackupFileName As String = Nothing                       'バックアップファイル名
        Dim DialogTitle As String = Nothing                          '参照ダイアログタイトル
        Dim ArrayValue As String = Nothing                           '値(左側)(iniファイルで利用)※SolidWorks材料データでは利用不可
        Dim ArrayValue2 As String = Nothing                          '値(右側)(iniファイルで利用)※SolidWorks材料データでは利用不可
        Dim OArrayColumn As Integer                                  '列位置                                      OpenFileDialogで取得する材料データファイル用(オリジナル)
        Dim A(,) As String                                           '行データ連想配列                            OpenFileDialogで取得する材料データファイル用(オリジナル)
        Dim requiredCount As Integer = Nothing                       '必須項目カウンタ                            OpenFileDialogで取得する材料データファイル用(オリジナル)
        Dim Coll As Collection                                       'コレクション［ColumnsNo]なる変数名           OpenFileDialogで取得する材料データファイル用(オリジナル)
        Dim CategoryDic As Dictionary(Of String, List(Of String))    'ディクショナリー                            OpenFileDialogで取得する材料データファイル用(オリジナル)
        Dim MstnsLine As String = Nothing                            'クラスの指定："http//www.solidworks.com/sldmaterials"
        Dim tFile As String = Nothing
        Dim sLineTotal As Integer = Nothing
        Dim AimingExtract As String
        Dim CsvLineAfterCount As Long = Nothing
        Dim loopCounter As Long = Nothing
        Dim ClassificationCount As Long = Nothing
        Dim oDicKey As String = Nothing
        Dim FirstFlag As Boolean = Nothing
        Dim tempClass As Long
        Dim lastColumn As Long
        Dim countSkip As Long
        Dim tagClass As String
        Dim tagName As String
        Dim lineCount As Long
        Dim ClassNameList As ArrayList
        Dim ClassLineList As ArrayList
        Dim SldmatLineList As ArrayList
        Dim MaterialNameList As ArrayList
        Dim MaterialLineList As ArrayList
        Dim tagMaterialName As String
        Dim tagClassification As String
        Dim findClassification As ArrayList
        Dim indexClassification As Integer
        Dim tagStartPoint As Integer
        Dim tagEndPoint As Integer
        Dim lineOriginal As String
        Dim text As StringBuilder
        Dim writeText As String
        Dim insertIdx As Integer
        Dim insertText As String
        Dim Vline As Integer
        Dim AppendSldmatFlag As Boolean
        Dim wCnt As Long
        Dim wrtColumn As Long
        Dim columnNo As Long
        Dim ExistingMaterialFlag As Boolean
        Dim CategoryMaterialDic As Object
        Dim sCategory As String
        Dim sMaterialName As String
        Dim tempCount As Integer
        Dim classOccur As Integer
        Dim classOccurAfter As Integer

        ' RadioButton1 selects a new library; any other choice appends to an existing one.
        If RadioButton1.Checked = True Then
            NewLibraryFlag = True
        End If

        CsvPath = TextBox1.Text
        If Not System.IO.File.Exists(CsvPath) Then
            MessageBox.Show("材料データファイルが見つかりません" & vbNewLine & "材料データファイルを確認して下さい。", "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            Exit Sub
        End If

        Try
            Dim filter As String = Nothing
            filter = "ユーザ定義材料データベースファイル (*.sldmat)|*.sldmat"

            '保存先
            If NewLibraryFlag = True Then
                DialogTitle = "新規ライブラリを保存"
                SaveFileDialog1.Filter = filter
                SaveFileDialog1.Title = DialogTitle
                SaveFileDialog1.FileName = ""
                If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Sldmatpath = SaveFileDialog1.FileName
                Else
                    Exit Sub
                End If

            Else
                DialogTitle = "追加先ライブラリを選択"
                OpenFileDialog1.Filter = filter
                OpenFileDialog1.Title = DialogTitle
                OpenFileDialog1.FileName = ""
                If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Sldmatpath = OpenFileDialog1.FileName
                Else
                    Exit Sub
                End If
            End If


            ' An empty path stops quietly; a standard library name is refused in either mode,
            ' compared case-insensitively through LCase.
            If Sldmatpath Is Nothing OrElse Sldmatpath = "" Then
                Exit Sub
            ElseIf LCase(Path.GetFileName(Sldmatpath)) = SystemFileName_1 Or LCase(Path.GetFileName(Sldmatpath)) = SystemFileName_2 Or LCase(Path.GetFileName(Sldmatpath)) = SystemFileName_3 Then
                If NewLibraryFlag = True Then
                    MessageBox.Show("標準の材料ライブラリと同じファイル名です。別のファイル名を指定してください。", "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                Else
                    MessageBox.Show("標準の材料ライブラリには追加できません。ユーザ定義材料ライブラリを選択してください。", "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                End If
                Exit Sub
            End If

            'Sldmatファイル存在したバックアップファイルを作成
            If Not NewLibraryFlag Then
                ' The backup name swaps .sldmat, matched case-insensitively, for an underscore,
                ' the 14-digit yyyyMMddHHmmss stamp and .sldmat.bak, so lib.SLDMAT becomes lib_
                ' plus the stamp plus .sldmat.bak. The backup is removed again only when the
                ' library has no classification to append to.
                BackupFileName = Replace(Sldmatpath, ".sldmat", "_" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".sldmat.bak", 1, -1, CompareMethod.Text)
                FileCopy(Sldmatpath, BackupFileName)
            Else
                ' Removing a same-named file lets the skeleton step further down run, since that
                ' step writes only when the file is absent.
                If System.IO.File.Exists(Sldmatpath) Then
                    System.IO.File.Delete(Sldmatpath)
                End If
            End If

            ''-----------------------------------------------------------------------
            Dim buf As String = New String(vbNullChar, 65536)
            Dim sections As String() = Nothing
            Dim ArrayList1 As ArrayList = New ArrayList()
            Dim ArrayList2 As ArrayList = New ArrayList()
            Dim ArrayList3 As ArrayList = New ArrayList()
            ' Each Titlename entry has the form key=left;right. Left is the internal name
            ' (Category, MaterialName, property tag) and right is the CSV header text. An entry
            ' without ";" throws at Arraytmp(1), and the general Catch ends the run with the
            ' error's message.
            GetPrivateProfileSection("Titlename", buf, buf.Length, iniFile)
            'セクション配列を作成
            sections = buf.TrimEnd(vbNullChar).Split(vbNullChar)

            ' RowArray stays in step with the loop, so entry i fills ArrayList2(i) and
            ' ArrayList3(i); every later lookup depends on these two lists sharing indexes.
            Dim RowArray As Long = 0
            ArrayValue = Nothing
            ArrayValue2 = Nothing

            For Each section As String In sections '参照したセクションをすべて読む
                ' Text after the first "=" is kept. An entry without "=" is taken whole, because
                ' InStr returns 0 and Mid then starts at 1.
                ArrayList1.Add(Mid(section, InStr(section, "=", CompareMethod.Binary) + 1)) 'セクション名と値を同時に取得すると、行番号加工処理時に不具合が起こる。
                Dim Arraytmp() As String = Split(ArrayList1(RowArray), ";")
                ' Trim removes spaces around each half, so "EX ; Elastic modulus" yields EX and
                ' Elastic modulus.
                ArrayValue = Trim(Arraytmp(0))
                ArrayValue2 = Trim(Arraytmp(1))
                ArrayList2.Add(ArrayValue)
                ArrayList3.Add(ArrayValue2)
                RowArray += 1
            Next
            'System.IO.File.ReadLines・・・一行ずつだと文字列中に改行コードがある場合対処不能
            System.IO.File.ReadAllLines(CsvPath, System.Text.Encoding.GetEncoding("utf-8"))

            '行数取得
            Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(CsvPath, System.Text.Encoding.GetEncoding("utf-8"))
                ' Records are counted with the same quoting settings as the fill pass, because a
                ' quoted field may hold commas or line breaks and a plain line count would then
                ' disagree with the record count.
                parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                parser.SetDelimiters(",")
                parser.HasFieldsEnclosedInQuotes = True
                parser.TrimWhiteSpace = False

                While (Not parser.EndOfData)
                    parser.ReadFields()
                    sLineTotal = sLineTotal + 1
                End While
            End Using

            ' One row per CSV record, with row 0 as the header, and one column per Titlename
            ' entry. A record with more fields than there are entries makes A(rowNo, columnsNo)
            ' throw, and the general Catch ends the run. Cells past the end of a shorter record
            ' stay Nothing.
            ReDim A(sLineTotal - 1, ArrayList2.Count - 1)

            '行・列指定＝セルの値取得
            Using sr1 = New Microsoft.VisualBasic.FileIO.TextFieldParser(CsvPath, System.Text.Encoding.GetEncoding("utf-8"))
                sr1.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                sr1.SetDelimiters(",")
                sr1.HasFieldsEnclosedInQuotes = True
                sr1.TrimWhiteSpace = False
                Dim rowNo As Integer        'カウンタを初期化
                Dim columnsNo As Integer    'カウンタを初期化
                rowNo = 0
                columnsNo = 0

                While Not sr1.EndOfData
                    Dim tmp = sr1.ReadFields()
                    columnsNo = 0  'カウンタを初期化
                    For Each tField In tmp
                        A(rowNo, columnsNo) = tField
                        columnsNo += 1
                        ' Header texts are appended after the Titlename names, so indexes below
                        ' the Titlename count in ArrayList2 still give the internal names that
                        ' IllegalChar and the property writer read.
                        If rowNo = 0 Then ArrayList2.Add(tField)  'csv項目の一部をリストに追加（Categoryとか置換対象）
                    Next
                    rowNo += 1
                End While
            End Using

            'コレクションの作成//各項目のcsv列位置取得
            requiredCount = 0
            ' Maps each of the first three Titlename headers to its CSV column. A header repeated
            ' in the CSV adds the same key twice and throws, and a header missing from the CSV
            ' makes the later Coll(...) lookups throw. Either case ends in the general Catch.
            Coll = New Microsoft.VisualBasic.Collection()
            For OArrayColumn = 0 To UBound(A, 2) Step 1
                If A(0, OArrayColumn) = ArrayList3(0) Then
                    requiredCount += 1
                    Coll.Add(OArrayColumn, ArrayList3(0))
                ElseIf A(0, OArrayColumn) = ArrayList3(1) Then
                    requiredCount += 1
                    Coll.Add(OArrayColumn, ArrayList3(1))
                ElseIf A(0, OArrayColumn) = ArrayList3(2) Then
                    requiredCount += 1
                    Coll.Add(OArrayColumn, ArrayList3(2))
                End If
            Next

            '各項目のCSVデータを使ったディクショナリー用意
            CategoryDic = New Dictionary(Of String, List(Of String))

            '材料名・カテゴリー重複しないデータ作成
            For rowCount = 1 To UBound(A, 1)
                Dim CategoryName As String = A(rowCount, Coll(ArrayList3(0)))
                Dim MaterialNameStr As String = A(rowCount, Coll(ArrayList3(1)))
                If CategoryDic.ContainsKey(CategoryName) Then
                    Dim oMaterialList As List(Of String) = CategoryDic(CategoryName)
                    If Not oMaterialList.Contains(MaterialNameStr) Then oMaterialList.Add(MaterialNameStr)
                    CategoryDic.Remove(CategoryName)
                    CategoryDic.Add(CategoryName, oMaterialList)
                Else
                    Dim oMaterialList As New List(Of String)
                    oMaterialList.Add(MaterialNameStr)
                    CategoryDic.Add(CategoryName, oMaterialList)
                End If
            Next

            '必須項目確認
            If Coll(ArrayList3(0)) <> 0 Or Coll(ArrayList3(1)) <> 1 Or Coll(ArrayList3(2)) <> 2 Then
                ' Reached when the three required headers exist but are not in CSV columns 0, 1
                ' and 2 in Titlename order; a CSV with the material-name header in column 0 and
                ' the category header in column 1 stops here.
                MessageBox.Show("必須項目が所定の列にありません。" & vbNewLine & "CSVデータを確認して下さい。", "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                Exit Sub
            End If
            '最適なCSVデータ確認
            If Coll.Count <> 3 Then
                MessageBox.Show("最適なCSVデータではありません。" & vbNewLine & "CSVデータを確認して下さい。", "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                Exit Sub
            End If

            ' Each required column must be filled in every data row; the header row is not
            ' checked.
            If (BlankCellCheck(A, Coll(ArrayList3(0)))) Then
                MessageBox.Show("最適なCSVデータではありません。" & vbNewLine & "CSVデータを確認して下さい。", "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                Exit Sub
            End If

            If (BlankCellCheck(A, Coll(ArrayList3(1)))) Then
                MessageBox.Show("最適なCSVデータではありません。" & vbNewLine & "CSVデータを確認して下さい。", "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                Exit Sub
            End If

            If (BlankCellCheck(A, Coll(ArrayList3(2)))) Then
                MessageBox.Show("最適なCSVデータではありません。" & vbNewLine & "CSVデータを確認して下さい。", "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                Exit Sub
            End If

            'Sldmatファイル存在しない場合　ファイル作成
            If NewLibraryFlag AndAlso Not System.IO.File.Exists(Sldmatpath) Then
                ' The skeleton holds the root element and a curves block but no classification,
                ' which is the state the main loop detects to place the first category right after
                ' </curves>.
                Using writer As StreamWriter = New StreamWriter(Sldmatpath, False, System.Text.Encoding.GetEncoding("UTF-16"))  '上書きできない場合あり。こちらを利用する。
                    MstnsLine = "<?xml version=""1.0"" encoding=""UTF-16"" standalone=""no""?>" & vbCrLf & "<mstns:materials xmlns:mstns=""http//www.solidworks.com/sldmaterials"" xmlns:msdata=""urn:schemas-Microsoft - com: Xml-msdata"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:schemaLocation=""http://matwebtest.matweb.com/sw/XSD/sldmaterials.xsd"" xmlns:sldcolorswatch=""http://www.solidworks.com/sldcolorswatch"" version=""2008.03"">" & vbCrLf & T & "<curves id=""curve0"">" & vbCrLf & T & T & "<point x=""1.0"" y=""1.0""/>" & vbCrLf & T & T & "<point x=""2.0"" y=""2.0""/>" & vbCrLf & T & T & "<point x=""3.0"" y=""3.0""/>" & vbCrLf & T & "</curves>" & vbCrLf & "</mstns:materials>"
                    writer.WriteLine(MstnsLine)
                    writer.Close()
                End Using
            End If

            AppendSldmatFlag = True     'フラグ初期化

            'CSV禁則文字確認
            For wCnt = 1 To UBound(A, 1) Step 1                          '行カウンタ1からUBoundの長さで廻す
                For wrtColumn = 0 To UBound(A, 2) Step 1                 '列カウンタ0からUBoundの長さで廻す
                    A(wCnt, wrtColumn) = IllegalChar(A(wCnt, wrtColumn), wCnt, wrtColumn, ArrayList2, AppendSldmatFlag)
                    If Not AppendSldmatFlag Then Exit Sub
                Next
            Next

            CsvLineAfterCount = 0
            ' The column loop runs columnNo from 0 to this value and reads A(0, columnNo), but A
            ' has one column per Titlename entry. The section therefore needs at least one more
            ' entry than this value, or the read throws for any row not already skipped as a
            ' duplicate.
            lastColumn = 122
            countSkip = 0
            tagName = Nothing
            For Each rItem In ArrayList2

                If rItem = "MaterialName" Then
                    tagName = ArrayList3(countSkip)
                End If

                If A(0, countSkip) = tagName Then
                    Exit For
                End If

                countSkip = countSkip + 1
            Next

            'カテゴリとマテリアル名の重複確認
            loopCounter = 1
            CategoryMaterialDic = Nothing
            oDicKey = Nothing
            ' Late-bound dictionary of category:material keys over all rows, header included. The
            ' first repeat shows the pair and stops the run; for example, two rows with Steel and
            ' S1 both give Steel:S1.
            CategoryMaterialDic = CreateObject("Scripting.Dictionary")

            For loopCounter = 0 To UBound(A, 1)             '行カウンタを0から指定の行数まで回す
                oDicKey = A(loopCounter, Coll(ArrayList3(0)))
                oDicKey = oDicKey + ":" + A(loopCounter, Coll(ArrayList3(1)))
                If Not CategoryMaterialDic.Exists(oDicKey) Then
                    CategoryMaterialDic.Add(oDicKey, oDicKey)
                Else
                    MessageBox.Show(oDicKey & "カテゴリとマテリアル名は重複している為、" & vbNewLine & "登録が出来ません。CSVファイルを確認して下さい。", "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                    CategoryMaterialDic = Nothing
                    oDicKey = Nothing
                    Exit Sub

                End If
            Next
            CategoryMaterialDic = Nothing
            oDicKey = Nothing

            'CSVのLINE行ループ設定
            ClassNameList = New ArrayList
            tempClass = 0
            ClassLineList = New ArrayList
            tagClass = "classification name"
            ClassificationCount = 0
            FirstFlag = True

            ' One pass per data row, row MAIN2 + 1. Each pass rereads the file the previous pass
            ' wrote, so a category or material added for an earlier row is found by the scans for
            ' later rows.
            For MAIN2 = 0 To UBound(A, 1) - 1

                'この階層で必要な変数・配列等を作る
                SldmatLineList = New ArrayList
                AimingExtract = Nothing                                                       'リセット
                'Sldmatファイルの読込と情報取得
                Using sr = New IO.StreamReader(Sldmatpath, System.Text.Encoding.GetEncoding("UTF-16"))
                    ' Blank lines are dropped, and the end-of-file Nothing also equals "" here.
                    ' The kept lines are rejoined with vbNewLine, so AimingExtract has CR LF
                    ' between every pair of lines whatever the file used, and the offset
                    ' arithmetic below depends on that.
                    Do
                        tFile = sr.ReadLine()
                        If tFile <> "" Then
                            SldmatLineList.Add(tFile)
                        End If
                    Loop While Not tFile Is Nothing    'ヌル（ファイルの終端）に来たら終了
                    AimingExtract = String.Join(vbNewLine, DirectCast(SldmatLineList.ToArray(GetType(String)), String()))
                    sr.Close()
                End Using
                tFile = Nothing                                                       'リセット
                ' Reset together with the lists so tempClass stays the zero-based index into
                ' SldmatLineList that ClassLineList records.
                tempClass = 0
                ClassNameList = New ArrayList
                ClassLineList = New ArrayList

                'sldmat行読み込む。分類の設定を含む行を見つける
                For Each line In SldmatLineList    'リストのループはDoLoop等より任意アドレス指定ができないぶん、シンプル

                    If (line = ControlChars.NullChar) Or (line = Nothing) Then

                        tempClass = tempClass + 1   ' .sldmat(s) Line count   指定する
                    ElseIf (InStr(line, tagClass) >= 1) Then

                        ' The name lies between the first and last quote of the line: for
                        ' <classification name="Steel"> InStr gives 22 and InStrRev gives 28, so
                        ' tagEndPoint is 27 and Mid(line, 23, 5) returns Steel.
                        tagStartPoint = InStr(line, """")
                        tagEndPoint = InStrRev(line, """") - 1

                        ClassNameList.Add(Mid(SldmatLineList(tempClass), tagStartPoint + 1, tagEndPoint - tagStartPoint))
                        ClassLineList.Add(tempClass)
                    End If
                    tempClass = tempClass + 1   ' .sldmat(s) Line count   指定する
                Next


                'sldmat行読み込む。マテリアル名の設定を含む行を見つける
                MaterialNameList = New ArrayList
                ' Same scan for material lines, except that the name ends at the second quote
                ' because these lines carry more attributes. MaterialLineList keeps line indexes
                ' so the duplicate check can test whether a material lies between two
                ' classification lines.
                lineCount = 0
                MaterialLineList = New ArrayList
                tagMaterialName = "material name"
                lineCount = 0
                For Each line In SldmatLineList    'リストのループはDoLoop等より任意アドレス指定ができないぶん、シンプル

                    If (line = ControlChars.NullChar) Or (line = Nothing) Then

                        lineCount = lineCount + 1   ' .sldmat(s) Line count   指定する
                    ElseIf (InStr(line, tagMaterialName) >= 1) Then

                        tagStartPoint = InStr(line, """")
                        tagEndPoint = InStr(tagStartPoint + 1, line, """") - 1

                        MaterialNameList.Add(Mid(SldmatLineList(lineCount), tagStartPoint + 1, tagEndPoint - tagStartPoint))
                        MaterialLineList.Add(lineCount)
                    End If

                    lineCount = lineCount + 1   ' .sldmat(s) Line count   指定する
                Next

                tagClassification = Nothing
                findClassification = New ArrayList
                ' Finds the text offset of the first listed category whose opening tag is found in
                ' AimingExtract; it serves only as the fallback insertion point for a new category
                ' when the text has no </classification>.
                For loopClass = 0 To ClassNameList.Count - 1

                    '分類情報の行を検索
                    tagClassification = "<classification name=""" & ClassNameList(loopClass) & """"c & ">"
                    ' The tag text is rebuilt exactly as this tool writes it, so a tag with extra
                    ' attributes or other spacing yields -1 and is passed over.
                    indexClassification = AimingExtract.IndexOf(tagClassification)

                    If indexClassification > 0 Then
                        findClassification.Add(indexClassification)
                        Exit For
                    End If
                Next

                ' A new library with no category yet takes its fallback point just past </curves>.
                ' With the tag at offset 300 it stores 300 + 9 + 1 = 310, the LF of the CR LF
                ' after the tag, which the category insert then moves back one to the CR.
                If NewLibraryFlag And ClassNameList.Count = 0 Then        '新規ライブラリでcategoryが存在せず
                    tagClassification = "</curves>"
                    indexClassification = AimingExtract.IndexOf(tagClassification)
                    If indexClassification > 0 Then
                        findClassification.Add(indexClassification + Len(tagClassification) + 1)
                    End If

                ElseIf Not NewLibraryFlag And ClassNameList.Count = 0 Then
                    ' Only possible on the first pass, since each completed row leaves a category
                    ' in the file; the library is unchanged, so its backup is removed.
                    MsgBox("このファイルには追加できません。", vbCritical, "ユーザ定義材料ライブラリ一括登録ツール")
                    'バックアップファイル消去
                    System.IO.File.Delete(BackupFileName)
                    Exit Sub
                End If

                ' The file is opened without emptying it and is emptied only once the new text is
                ' built, so an error while building leaves it as it was.
                Using writer As New StreamWriter(New FileStream(Sldmatpath, FileMode.OpenOrCreate), System.Text.Encoding.GetEncoding("UTF-16"))
                    ' Offsets are searched in AimingExtract but inserted into text. They agree
                    ' only until the first insertion of this row, so every search comes before any
                    ' insert, and later inserts move forward from the running position Vline.
                    text = New StringBuilder(AimingExtract)
                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    ExistingMaterialFlag = False
                    ' For each column, the inner loop counts through ArrayList3 until the header
                    ' matches, leaving CsvLineAfterCount - 1 as the Titlename index. A column
                    ' headed with the text of ArrayList3(5) stops at count 6, so ArrayList2(5)
                    ' names it. A repeated header text resolves to its first entry.
                    For columnNo = 0 To lastColumn
                        For Each rSource In ArrayList3
                            CsvLineAfterCount = CsvLineAfterCount + 1
                            ' Once a duplicate material is found, every remaining column leaves
                            ' here before reading the grid, so the row adds nothing.
                            If ExistingMaterialFlag Then Exit For
                            If A(0, columnNo) = rSource Then '※行列を入れ替える場合変化させ調整。
                                ' Nothing only for columns past the end of a short record; an
                                ' empty string is not Nothing and goes on to the branches below.
                                If A(MAIN2 + 1, columnNo) IsNot Nothing Then
                                    If ArrayList2(CsvLineAfterCount - 1) = "Category" Then
                                        ' FirstFlag ends True when the category is new to the
                                        ' library and False when a classification with that exact
                                        ' name exists; the MaterialName branch and the closing
                                        ' block both take their path from it.
                                        FirstFlag = True
                                        For Each rCheck In ClassNameList
                                            If rCheck = A(MAIN2 + 1, columnNo) Then
                                                FirstFlag = False
                                                Exit For
                                            End If
                                        Next
                                        If Not FirstFlag Then Exit For                                               '次の列へ。
                                        writeText = T & "<classification name=""" & A(MAIN2 + 1, columnNo) & """>"
                                        ' A new category goes after the last </classification> in
                                        ' the text; when there is none, the fallback offset found
                                        ' above is used.
                                        insertIdx = AimingExtract.LastIndexOf("</classification>")
                                        If insertIdx = -1 Then
                                            insertIdx = findClassification(0)
                                        Else
                                            insertIdx = insertIdx + "</classification>".Length
                                        End If
                                        ' After </classification> the next character is the CR of
                                        ' the joined CR LF. The fallback offset lands on the LF
                                        ' instead, and stepping back one keeps the new CR LF from
                                        ' splitting an existing pair.
                                        If text.ToString().Substring(insertIdx, 1) = vbLf Then
                                            insertIdx -= 1
                                        End If
                                        text.Insert(insertIdx, vbCrLf)
                                        insertIdx += vbCrLf.Length
                                        text.Insert(insertIdx, writeText)
                                        ' Vline now points at the end of the new opening tag,
                                        ' where the material will follow.
                                        Vline = insertIdx + Len(writeText)
                                    ElseIf ArrayList2(CsvLineAfterCount - 1) = "MaterialName" Then
                                        ' A new category gets its material directly after its
                                        ' opening tag; the closing block writes the
                                        ' classification's end tag.
                                        If FirstFlag = True Then
                                            text.Insert(Vline, vbCrLf)
                                            Vline = Vline + vbCrLf.Length
                                            insertText = T & T & "<material name=""" & A(MAIN2 + 1, columnNo) & """ description=""-"" propertysource=""0"">" + vbCrLf + T & T & T & "<physicalproperties>"
                                            text.Insert(Vline, insertText)
                                            Vline = Vline + Len(insertText)
                                            insertText = Nothing
                                            ClassificationCount = ClassificationCount + 1
                                            CsvLineAfterCount = 0
                                            Exit For
                                        End If
                                        '既存カテゴリの場合、同じカテゴリ内に同じマテリアル名があるか確認する
                                        sCategory = A(MAIN2 + 1, Coll(ArrayList3(0)))
                                        ' For an existing category, classOccur and classOccurAfter
                                        ' bound its lines. The first is its classification line
                                        ' index, and the second is the next classification's
                                        ' index, or the line count when it is the last. If the
                                        ' name appears in several classification lines, the last
                                        ' one sets the bounds.
                                        sMaterialName = A(MAIN2 + 1, Coll(ArrayList3(1)))

                                        tempCount = 0
                                        For Each rCheck As String In ClassNameList
                                            If rCheck = sCategory Then
                                                classOccur = ClassLineList(tempCount)
                                                If ClassLineList.Count > tempCount + 1 Then
                                                    classOccurAfter = ClassLineList(tempCount + 1)
                                                Else
                                                    classOccurAfter = SldmatLineList.Count
                                                End If

                                            End If
                                            tempCount = tempCount + 1
                                        Next

                                        For tempCount = 0 To MaterialNameList.Count - 1
                                            ' The bounds are strict, so only material lines
                                            ' between this category's line and the next
                                            ' classification line count. A duplicate sets
                                            ' ExistingMaterialFlag, which skips the rest of the row
                                            ' and the closing block below.
                                            If (classOccur < MaterialLineList(tempCount) And classOccurAfter > MaterialLineList(tempCount)) AndAlso sMaterialName = MaterialNameList(tempCount) Then
                                                ExistingMaterialFlag = True
                                                Exit For
                                            End If
                                        Next

                                        If ExistingMaterialFlag Then
                                            Exit For
                                        End If
                                        For Each rCheck In ClassNameList
                                            ' columnNo - 1 is the category cell only because the
                                            ' check above forces Category into column 0 and
                                            ' MaterialName into column 1.
                                            If rCheck = A(MAIN2 + 1, columnNo - 1) Then
                                                tagClassification = "<classification name=""" & rCheck & """"c & ">"
                                                indexClassification = AimingExtract.IndexOf(tagClassification)
                                                ' Points just before this category's closing line.
                                                ' IndexOf finds </classification> after the opening
                                                ' tag, and minus 3 steps back over the one-tab
                                                ' indent, the LF and the CR. A tag at 500 gives
                                                ' Vline 497, the CR ending the previous line, so the
                                                ' new CR LF and material text land after that line.
                                                Vline = AimingExtract.IndexOf("</classification>", indexClassification) - 3
                                                Exit For
                                            End If
                                        Next
                                        ' The AimingExtract offset is still valid in text here,
                                        ' because an existing category made the Category branch
                                        ' exit without inserting anything in this row.
                                        insertText = T & T & "<material name=""" & A(MAIN2 + 1, columnNo) & """  description=""-"" propertysource=""0"">" + vbCrLf + T & T & T & "<physicalproperties>"
                                        text.Insert(Vline, vbCrLf)
                                        Vline = Vline + vbCrLf.Length
                                        text.Insert(Vline, insertText)
                                        Vline = Vline + Len(insertText)
                                        insertText = Nothing
                                        ClassificationCount = ClassificationCount + 1
                                        CsvLineAfterCount = 0
                                        Exit For
                                    ElseIf (ArrayList2(CsvLineAfterCount - 1) = "MaterialUnits" _
                                        Or ArrayList2(CsvLineAfterCount - 1) = "ModelType" _
                                        Or ArrayList2(CsvLineAfterCount - 1) = "Description" _
                                        Or ArrayList2(CsvLineAfterCount - 1) = "SOURCE") Then
                                        '何もしない
                                    Else
                                        '(物理特性)各行取得
                                        text.Insert(Vline, vbCrLf)
                                        ' Writes one property element named by the Titlename
                                        ' internal name, with the header as displayname and the
                                        ' escaped cell as value. Entry P1=EX;Elastic modulus with
                                        ' cell 2.1e11 gives <EX displayname="Elastic modulus"
                                        ' value="2.1e11" usepropertycurve="0" />.
                                        Vline = Vline + vbCrLf.Length
                                        insertText = T & T & T & T & "<" & ArrayList2(CsvLineAfterCount - 1) & " displayname=" & """"c & rSource & """"c & " value=" & """"c & A(MAIN2 + 1, columnNo) & """"c & " usepropertycurve=" & """"c & "0" & """"c & " />"
                                        text.Insert(Vline, insertText)
                                        Vline = Vline + Len(insertText)
                                        insertText = Nothing
                                        CsvLineAfterCount = 0
                                        Exit For
                                    End If
                                Else
                                    ' A Nothing cell just moves on to the next column.
                                    CsvLineAfterCount = 0
                                    Exit For
                                End If
                            End If
                        Next

                        ' Reset so the next column's header search starts again from the first
                        ' Titlename entry.
                        CsvLineAfterCount = 0   '初期化
                    Next
                    ' A new category closes its material and then its classification. Vline is
                    ' advanced past all but the final CR LF, tab and </classification>, leaving it
                    ' inside the classification.
                    If FirstFlag = True Then                                                            '新規マテリアル登録
                        text.Insert(Vline, vbCrLf)
                        Vline = Vline + vbCrLf.Length
                        insertText = T & T & T & "</physicalproperties>" + vbCrLf + T & T & T & "<xhatch name=""なし"" angle=""0"" scale=""1""/>" + vbCrLf + T & T & T & "<shaders>" + vbCrLf + T & T & T & T & "<pwshader2 name=""色"" path=""\color.p2m""/>" + vbCrLf + T & T & T & "</shaders>" + vbCrLf + T & T & T & "<swatchcolor RGB=""CAD1EE"">" + vbCrLf + T & T & T & T & "<sldcolorswatch:Optical Ambient=""1.000000"" Transparency=""0.000000"" Diffuse=""1.000000"" Specularity=""1.000000"" Shininess=""0.310000"" Emission=""0.000000""/>" + vbCrLf + T & T & T & "</swatchcolor>" + vbCrLf + T & T & "</material>" + vbCrLf + T & "</classification>"
                        text.Insert(Vline, insertText)
                        Vline = Vline + Len(insertText.Replace(vbCrLf + T & "</classification>", ""))
                        insertText = Nothing
                        CsvLineAfterCount = 0
                    Else
                        ' An existing category closes only the material. A duplicate material
                        ' skips this, and the pass writes the library back unchanged.
                        If ExistingMaterialFlag = False Then                                            '既存カテゴリで、後すべて作成
                            text.Insert(Vline, vbCrLf)
                            Vline = Vline + vbCrLf.Length
                            insertText = T & T & T & "</physicalproperties>" + vbCrLf + T & T & T & "<xhatch name=""なし"" angle=""0"" scale=""1""/>" + vbCrLf + T & T & T & "<shaders>" + vbCrLf + T & T & T & T & "<pwshader2 name=""色"" path=""\color.p2m""/>" + vbCrLf + T & T & T & "</shaders>" + vbCrLf + T & T & T & "<swatchcolor RGB=""CAD1EE"">" + vbCrLf + T & T & T & T & "<sldcolorswatch:Optical Ambient=""1.000000"" Transparency=""0.000000"" Diffuse=""1.000000"" Specularity=""1.000000"" Shininess=""0.310000"" Emission=""0.000000""/>" + vbCrLf + T & T & T & "</swatchcolor>" + vbCrLf + T & T & "</material>"
                            text.Insert(Vline, insertText)
                            Vline = Vline + Len(insertText)
                            insertText = Nothing
                        End If
                        CsvLineAfterCount = 0                                                           '必ず実行
                    End If

                    lineOriginal = text.ToString()
                    ' The stream was opened without truncation, so SetLength(0) discards the old
                    ' bytes before the complete text is written in one go.
                    writer.BaseStream.SetLength(0)
                    writer.WriteLine(lineOriginal)
                    writer.Close()
                End Using

            Next MAIN2
            MessageBox.Show("　登録が完了しました。" & vbNewLine & vbNewLine & "　保存先：" & vbNewLine & Sldmatpath, "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            Cursor.Current = Cursors.Default

        Catch ex As System.IO.IOException
            ' Any IOException, including a failed backup copy or a locked library, is reported as
            ' the file being used by another process.
            MessageBox.Show("別のプロセスで使用されているため、プロセスはファイルにアクセスできません。", "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
        Catch ex As Exception
            ' Other failures, such as grid or Coll lookups throwing on malformed CSV or ini data,
            ' stop the run with the exception message. The library keeps whatever the last
            ' completed pass wrote.
            MessageBox.Show("登録を中止しました。" & vbNewLine & ex.Message, "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
        End Try

    End Sub

    '■ブランクセル確認
    Function BlankCellCheck(ByVal c As Object, ByVal index As Integer) As Boolean
        ' Returns True at the first data row, counting from 1 so the header is skipped, whose cell
        ' in column index is empty. A grid holding only a header returns False. Any exception is
        ' swallowed, and the result stays False.
        Dim i As Long

        BlankCellCheck = False

        Try

            For i = 1 To UBound(c, 1)
                If c(i, index) = "" Then
                    BlankCellCheck = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            Exit Try
        End Try

    End Function


    '■禁則文字確認
    Function IllegalChar(ByVal StrOriginal As String, ByVal Rows As Long, ByVal Columns As Long, ByVal oArrayVaule2 As ArrayList, ByRef NGFlag As Boolean) As String
        ' Escapes &, <, > and the double quote for XML, & first so the ampersands of the later
        ' entities are not escaped again. A<B becomes A&lt;B, whereas escaping & last would give
        ' A&amp;lt;B. NGFlag is only ever cleared here; the caller sets it True once before its
        ' scan.
        Dim ReplaceVaule As String = StrOriginal
        Dim dv As Double
        Try
            ReplaceVaule = Replace(ReplaceVaule, "&", "&amp;")
            ReplaceVaule = Replace(ReplaceVaule, "<", "&lt;")
            ReplaceVaule = Replace(ReplaceVaule, ">", "&gt;")
            ReplaceVaule = Replace(ReplaceVaule, """", "&quot;")

            ' Data cells outside Category, MaterialName, Description and SOURCE must be empty or
            ' parse as an invariant-culture number, so 2.1e11 passes and 1,000 fails.
            ' MaterialUnits and ModelType are not exempt here, so their cells must be numeric too,
            ' although Button2 writes nothing for them.
            If Rows <> 0 _
            AndAlso oArrayVaule2(Columns) <> "Category" _
            AndAlso oArrayVaule2(Columns) <> "MaterialName" _
            AndAlso oArrayVaule2(Columns) <> "Description" _
            AndAlso oArrayVaule2(Columns) <> "SOURCE" _
            AndAlso (StrOriginal IsNot Nothing And StrOriginal <> "") _
            AndAlso Not Double.TryParse(StrOriginal, Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dv) Then
                MessageBox.Show("入力された値は無効です。数値ではありません。" & vbNewLine &
                               "入力データを確認して下さい。" & vbNewLine &
                               "場所:   " & Rows & "行目の" & oArrayVaule2(Columns) & vbNewLine &
                               "　　　値:   " & StrOriginal, "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                NGFlag = False
                Exit Try
            ElseIf StrOriginal.IndexOf("|"c) >= 0 Then
                MessageBox.Show("入力された値は無効です。" & vbNewLine & _
                               Rows & "行目の" & oArrayVaule2(Columns) & "は　|　 禁則文字が含まれています。" & vbNewLine & _
                               "入力データを確認して下さい。", "ユーザ定義材料ライブラリ一括登録ツール", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                NGFlag = False
                Exit Try
            End If

        Catch ex As Exception
            Exit Try
        End Try

        ' Returned even after a refusal; the caller checks NGFlag and stops.
        IllegalChar = ReplaceVaule
    End Function


#Region "API設定"
    'プロファイル値取得
    Public Declare Auto Function GetPrivateProfileString Lib "KERNEL32.DLL" _
            (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
            ByVal lpReturnedString As System.Text.StringBuilder, _
            ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    'プロファイル値書込
    Public Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" _
            (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    'セットアップファイルのデータを取得する
    Public Declare Auto Function GetPrivateProfileInt Lib "KERNEL32.DLL" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

    'セットアップファイルのデータを取得する
    Public Declare Auto Function GetPrivateProfileSection Lib "KERNEL32.DLL" (ByVal appName As String, ByVal returnedString As String, ByVal bufferSize As Integer, ByVal fileName As String) As Integer
#End Region

End Class
