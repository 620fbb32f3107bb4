''' <summary>
''' Each test runs the built program as its own process under mono in a fresh temp folder, types
''' answers through standard input, and then checks the console text, the folder tree it made and
''' the workbook it wrote. NewDir supplies the folder and config, MakeSheet writes the input
''' workbook into it, Run executes the program there, and Made lists what appeared under the stamped
''' output folder. Stamp is fixed once when the class loads, so expected names use the day the tests
''' started.
''' </summary>
Public Class OsGeneratorTests

    Private Shared ReadOnly ExeDir As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly Stamp As String = "structure_" & Format(Now, "yyyyMMdd")

    ' A folder of its own holding the shipped ostoolcm.xml.
    Private Shared Function NewDir() As String
        ' A GUID-named folder keeps test cases from seeing each other's files.
        Dim dir = Path.Combine(Path.GetTempPath(), "ostoolcm-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.Copy(Path.Combine(ExeDir, "ostoolcm.xml"), Path.Combine(dir, "ostoolcm.xml"))
        Return dir
    End Function

    ' Writes structure.xlsx with Sheet1: header row 1, then a row for each "number|kind|title".
    ' A number without a dot goes in as a number, as Excel keeps it.
    Private Shared Sub MakeSheet(ByVal dir As String, ByVal numberHeader As String, ByVal ParamArray rows As String())
        Using book As New XLWorkbook()
            Dim ws = book.AddWorksheet("Sheet1")
            ' Passing Nothing leaves D1 blank, which the missing-parent case relies on.
            If numberHeader IsNot Nothing Then ws.Cell(1, 4).Value = numberHeader
            ws.Cell(1, 8).Value = "Titel"
            For i = 0 To rows.Length - 1
                Dim f = rows(i).Split("|"c)
                ' For example "2" is stored as the number 2.0, while "1.1" stays text.
                If f(0).Contains(".") Then ws.Cell(i + 2, 4).Value = f(0) Else ws.Cell(i + 2, 4).Value = CDbl(f(0))
                ws.Cell(i + 2, 6).Value = f(1)
                ws.Cell(i + 2, 8).Value = f(2)
            Next
            book.SaveAs(Path.Combine(dir, "structure.xlsx"))
        End Using
    End Sub

    ' Runs the built ostoolcm.exe under mono in dir, with input as what is typed.
    Private Shared Function Run(ByVal dir As String, ByVal input As String) As String
        ' The quotes keep an exe path containing spaces as one argument.
        Dim psi As New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(ExeDir, "ostoolcm.exe") & """") With {
            .WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using p = Diagnostics.Process.Start(psi)
            p.StandardInput.Write(input)
            ' Closing stdin ends the input. Reading all output before WaitForExit keeps a full
            ' output pipe from blocking the child.
            p.StandardInput.Close()
            Dim out = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return out
        End Using
    End Function

    ' What lies under dir/root, relative and sorted.
    Private Shared Function Made(ByVal dir As String, Optional ByVal root As String = Nothing) As String()
        Dim top = Path.Combine(dir, If(root, Stamp))
        Dim all = Directory.GetFileSystemEntries(top, "*", SearchOption.AllDirectories)
        ' Cutting top.Length + 1 characters drops the top folder and its separator. Ordinal order
        ' keeps the comparison independent of culture.
        Return all.Select(Function(e) e.Substring(top.Length + 1)).OrderBy(Function(e) e, StringComparer.Ordinal).ToArray()
    End Function

    <Fact>
    Public Sub MakesTreeAndFullPathColumn()
        Dim dir = NewDir()
        MakeSheet(dir, "Nr", "1|D|Docs", "1.1|D| Specs ", "1.1.1|F|Notes", "2|D|Other", "2.1|F|Readme")
        Dim input = File.ReadAllBytes(Path.Combine(dir, "structure.xlsx"))

        Assert.Contains("FINI!", Run(dir, "j" & vbLf & vbLf))

        ' "1.1.1|F|Notes" becomes a .txt file under both parents. " Specs " appears trimmed in the
        ' path, while its cell keeps the spaces.
        Dim rows = {"1-D-Docs", "1-D-Docs/1-D-Specs", "1-D-Docs/1-D-Specs/1-F-Notes.txt", "2-D-Other", "2-D-Other/1-F-Readme.txt"}
        Assert.Equal(rows.Concat({Stamp & "_ostool.xlsx"}).OrderBy(Function(e) e, StringComparer.Ordinal), Made(dir))
        Assert.Equal("ostoolcm generated file", File.ReadAllText(Path.Combine(dir, Stamp, rows(2))))
        ' The input workbook must be unchanged byte for byte, since only the copy inside the
        ' stamped folder is edited.
        Assert.Equal(input, File.ReadAllBytes(Path.Combine(dir, "structure.xlsx")))
        Using book As New XLWorkbook(Path.Combine(dir, Stamp, Stamp & "_ostool.xlsx"))
            Dim ws = book.Worksheet("Sheet1")
            Assert.Equal("FullPath", ws.Cell(1, 9).GetString())
            Assert.Equal(" Specs ", ws.Cell(3, 8).GetString())
            For i = 0 To rows.Length - 1
                ' Column 9 of row i + 2 holds the entry's path, prefixed with "./" and the stamp
                ' folder.
                Assert.Equal("./" & Stamp & "/" & rows(i), ws.Cell(i + 2, 9).GetString())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ErrorPathsStopAndSay()
        Dim dir = NewDir()
        ' With no input workbook, nothing may be created.
        Assert.Contains("ERROR: ./structure.xlsx not found", Run(dir, ""))
        Assert.Empty(Directory.GetDirectories(dir))

        dir = NewDir()
        MakeSheet(dir, "Nr", "1|D|A")
        ' The config now names a sheet the workbook lacks.
        File.WriteAllText(Path.Combine(dir, "ostoolcm.xml"), File.ReadAllText(Path.Combine(dir, "ostoolcm.xml")).Replace("Sheet1", "Nope"))
        Assert.Contains("Nope sheet nicht vorhanden!", Run(dir, "j" & vbLf))
        Assert.Equal({Stamp & "_ostool.xlsx"}, Made(dir))

        dir = NewDir()
        MakeSheet(dir, "Nr", "1|D|A")
        Assert.DoesNotContain("processed row", Run(dir, "n" & vbLf))
        ' This second run in the same folder expects the output folder with a "-1" suffix.
        Assert.Contains("Outputfile: ./" & Stamp & "-1/" & Stamp & "_ostool.xlsx", Run(dir, "n" & vbLf))
        Assert.Equal({Stamp & "_ostool.xlsx"}, Made(dir, Stamp & "-1"))

        dir = NewDir()
        MakeSheet(dir, Nothing, "1|D|A", "2.1|D|B")
        ' "2.1" sits in sheet row 3, and its parent "2" is absent.
        Assert.Contains("Error : 3 parent not found", Run(dir, "j" & vbLf))
        Assert.Equal({"1-D-A", Stamp & "_ostool.xlsx"}, Made(dir))

        ' Upward the search passes the header to row 1; downward it finds a parent with no path yet.
        dir = NewDir()
        MakeSheet(dir, "Nr", "2.1|D|B", "2|D|A")
        Assert.Contains("Error : 2 parent not found", Run(dir, "j" & vbLf))
        Assert.Equal({Stamp & "_ostool.xlsx"}, Made(dir))

        dir = NewDir()
        MakeSheet(dir, "Nr", "1|D|A", "1|D|A")
        ' The repeated number makes row 3 try to create a folder that row 2 already made.
        Assert.Contains("Error : 3 create folder", Run(dir, "j" & vbLf))
        Assert.Equal({"1-D-A", Stamp & "_ostool.xlsx"}, Made(dir))
    End Sub

    <Fact>
    Public Sub SeparatorOfTwoCharacters()
        ' Separators longer than one character must split correctly.
        Assert.Equal("1--2", osgenerator.getParent("1--2--3", "--"))
        Assert.Equal("3", osgenerator.getLastEle("1--2--3", "--"))
    End Sub

End Class
