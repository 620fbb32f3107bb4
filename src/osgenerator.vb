' Builds a folder and file tree on disk from an Excel outline whose rows carry dotted position
' numbers, titles and a kind marker. Main reads its settings from ostoolcm.xml, creates a fresh
' dated output root, copies the workbook into it and drives Excel through COM on that copy. Each
' row's number is split by getAnzEle, getParent and getLastEle, and findPos locates the parent
' row, whose stored path genDir extends. The result is written back into an inserted FullPath
' column so that later child rows can find it. ForceExcelToQuit uses the shared module-level Excel
' objects, and closer calls it before each exit to save the copy and release Excel.
Imports Microsoft.Office.Interop.Excel

Module osgenerator

    Structure TEnv
        Dim Konsole As Boolean

    End Structure

    Structure TInputFile
        Dim Pfad As String
        Dim Datei As String
        Dim PfadDatei As String 'zusammengesetzt aus Pfad und Datei
        Dim PfadDateiWork As String
        Dim sheet As String
        Dim PosNr As Integer ' = 4
        Dim PosTitle As Integer ' = 8
        Dim ZeileStart As Integer ' = 2
        Dim PosSep As String ' = "."
        Dim PosArt As Integer
        ''' <summary>
        ''' Column index from the settings; after Main inserts a column, it points at that new
        ''' column, which holds each row's generated path.
        ''' </summary>
        Dim FullPath As Integer
    End Structure

    Structure TOsGenerator
        Dim Pfad As String
        Dim Root As String
        Dim PfadRoot As String
        Dim NeuDir As String
        Dim Slash As String ' = "/" win "\"
        Dim DirSep As String ' = "-"
        Dim WrtPosArt As Boolean ' = True
        ''' <summary>
        ''' Kind marker of the row being processed; genDir reads this shared field, so Main must set
        ''' it before each genDir call.
        ''' </summary>
        Dim PosArt As String
        Dim PosTitle As String
        Dim OsVersion As String
    End Structure

    ''' <summary>
    ''' Working state of the main loop: the current row, the parent row, the row's number text, its
    ''' separator count, its last element and its parent number.
    ''' </summary>
    Structure TOsStruct
        Dim PosNow As Integer
        Dim PosParent As Integer
        Dim wert As String
        Dim Ebene As Integer
        Dim EleAnz As Integer
        Dim EleLst As String
        Dim EleParent As String
    End Structure

    Public env As TEnv
    Public ifile As TInputFile
    Public osgen As TOsGenerator
    Public os As TOsStruct
    Public objExcel As Application
    Public objWorkbook As Workbook
    Public objSheet As Worksheet

    Sub Main()
        'Scripting namespace - objFSO variable
        env.Konsole = True

        Dim objFSO = CreateObject("Scripting.FileSystemObject")
        Console.WriteLine("************************************************")
        Console.WriteLine("ostoolcm: generates filestructure from excel")
        Console.WriteLine("************************************************")
        Dim i As Integer
        Dim postfix As String
        Dim xml As XDocument

        xml = XDocument.Load("ostoolcm.xml")
        ifile.Pfad = xml.<ostoolcm>.<ifile>.<InputPfad>.Value
        ifile.Datei = xml.<ostoolcm>.<ifile>.<Datei>.Value
        ifile.sheet = xml.<ostoolcm>.<ifile>.<sheet>.Value
        ' Column and row settings arrive as text and are converted implicitly to Integer when
        ' assigned.
        ifile.PosNr = xml.<ostoolcm>.<ifile>.<PositionsNummer>.Value
        ifile.PosArt = xml.<ostoolcm>.<ifile>.<PosArt>.Value
        ifile.PosTitle = xml.<ostoolcm>.<ifile>.<PosTitle>.Value
        ifile.FullPath = xml.<ostoolcm>.<ifile>.<FullPath>.Value
        ifile.ZeileStart = xml.<ostoolcm>.<ifile>.<ZeileStart>.Value
        ifile.PosSep = xml.<ostoolcm>.<ifile>.<PosSep>.Value

        osgen.Slash = xml.<ostoolcm>.<osgen>.<Slash>.Value
        osgen.DirSep = xml.<ostoolcm>.<osgen>.<DirSep>.Value
        osgen.WrtPosArt = xml.<ostoolcm>.<osgen>.<WrtPosArt>.Value
        osgen.Pfad = xml.<ostoolcm>.<osgen>.<OutputPfad>.Value

        ' The eight-digit year-month-day stamp becomes part of the output root name.
        osgen.OsVersion = Format(Now, "yyyyMMdd")
        ifile.PfadDatei = ifile.Pfad & ifile.Datei
        If Not objFSO.FileExists(ifile.PfadDatei) Then
            Console.WriteLine("ERROR: " & ifile.PfadDatei & " not found")
            End
        End If
        ' The root name is the input file name up to its first dot, then an underscore and the
        ' stamp, so "plan.xlsx" gives "plan_" followed by the stamp.
        osgen.Root = Left(ifile.Datei, InStr(ifile.Datei, ".") - 1) & "_" & osgen.OsVersion

        i = 0
        postfix = ""
        ' Probes Root, Root-1, Root-2 and so on, and stops at the first name not on disk; if Root
        ' and Root-1 exist, postfix ends as "-2".
        While objFSO.folderexists(osgen.Pfad & osgen.Slash & osgen.Root & postfix)
            i = i + 1
            postfix = "-" & Trim(Str(i))
        End While
        'i hat aktuelle postfix  jetzt "root neu" machen

        osgen.PfadRoot = osgen.Pfad & osgen.Slash & osgen.Root & postfix
        ' The workbook copy lives inside the new root and is the only workbook edited and saved.
        ifile.PfadDateiWork = osgen.PfadRoot & osgen.Slash & osgen.Root & "_ostool.xlsx"

        If objFSO.folderexists(osgen.PfadRoot) Then
            Console.WriteLine(osgen.PfadRoot & " schon vorhanden! Löschen (j/n)?")
            'wenns root dir schon eistiert - nachfragen ob löschen
            If UCase(Console.ReadLine) = "J" Then
                objFSO.deletefolder(osgen.PfadRoot)
            Else
                End
            End If
        End If
        objFSO.CreateFolder(osgen.PfadRoot)
        ' end wenns schon da ist

        ' copy file
        objFSO.CopyFile(ifile.PfadDatei, ifile.PfadDateiWork, True)

        'excel
        objExcel = CreateObject("Excel.Application")
        ' An error that nothing catches still saves the copy and quits Excel.
        AddHandler AppDomain.CurrentDomain.UnhandledException, Sub() closer()
        objWorkbook = objExcel.Workbooks.Open(Filename:=ifile.PfadDateiWork)
        Try
            objSheet = objWorkbook.Sheets(ifile.sheet)
        Catch ex As Exception
            Console.WriteLine(ifile.sheet & " sheet nicht vorhanden!")
            closer()
            End
        End Try

        ' Inserts an empty column to the right of the configured one and moves FullPath onto it,
        ' with its header in the row above the first data row.
        objSheet.Cells(1, ifile.FullPath).EntireColumn.Offset(0, 1).Insert()
        ifile.FullPath = ifile.FullPath + 1
        objSheet.Cells(ifile.ZeileStart - 1, ifile.FullPath).Value = "FullPath"

        Console.WriteLine("Inputfile: " & ifile.PfadDatei)
        Console.WriteLine("Outputfile: " & ifile.PfadDateiWork)
        Console.WriteLine("start? j/n")
        If UCase(Console.ReadLine) <> "J" Then
            closer()
            End
        End If
        Console.WriteLine("processed row in table:")
        ' Rows are processed top to bottom until the first empty number cell.
        os.PosNow = ifile.ZeileStart
        os.wert = objSheet.Cells(os.PosNow, ifile.PosNr).value
        While Not IsNothing(os.wert)

            osgen.PosArt = objSheet.Cells(os.PosNow, ifile.PosArt).Value
            osgen.PosTitle = objSheet.Cells(os.PosNow, ifile.PosTitle).Value

            os.EleAnz = getAnzEle(os.wert, ifile.PosSep)
            ' A number without a separator, such as "3", becomes a top-level entry directly under
            ' the output root, named with the whole number.
            If os.EleAnz = 0 Then
                osgen.NeuDir = genDir(osgen.PfadRoot, os.wert, osgen.PosTitle)
            Else
                os.EleParent = getParent(os.wert, ifile.PosSep)
                ' Searches upward from the current row first, then downward, and stops at the
                ' first empty number cell in each direction, and upward at row 1. Returns 0 when the
                ' parent number is not found. A parent below has no path yet and counts as not found.
                os.PosParent = findPos(objSheet, ifile.PosNr, os.PosNow, os.EleParent)
                ' The parent must sit on an earlier row that already has a path, because the
                ' child's path extends the parent's stored path.
                If os.PosParent > 0 AndAlso Not IsNothing(objSheet.Cells(os.PosParent, ifile.FullPath).Value) Then
                    os.EleLst = getLastEle(os.wert, ifile.PosSep)
                    osgen.NeuDir = objSheet.Cells(os.PosParent, ifile.FullPath).Value
                    osgen.NeuDir = genDir(osgen.NeuDir, os.EleLst, osgen.PosTitle)
                Else
                    Console.WriteLine("Error : " & os.PosNow & " parent not found")
                    closer()
                    End
                End If
            End If

            Console.WriteLine(os.PosNow)
            ' Storing the path before creating the entry lets findPos-based lookups for later
            ' child rows use it.
            objSheet.Cells(os.PosNow, ifile.FullPath).Value = osgen.NeuDir

            ' Only an exact "F" makes a file; any other marker, including empty, makes a folder,
            ' and genDir applies the same test when it adds ".txt".
            If osgen.PosArt = "F" Then
                erstellFile(osgen.NeuDir)
            Else
                Try
                    ' When two rows produce the same path, for example through a duplicate number
                    ' and title, CreateFolder fails and the run ends here.
                    objFSO.CreateFolder(osgen.NeuDir)
                Catch ex As Exception
                    Console.WriteLine("Error : " & os.PosNow & " create folder")
                    closer()
                    End
                End Try
            End If
            os.PosNow = os.PosNow + 1
            os.wert = objSheet.Cells(os.PosNow, ifile.PosNr).value
        End While
        Console.WriteLine("FINI! --press any key--")
        Console.ReadLine()
        closer()
    End Sub

    Function genDir(ByVal parentDir As String, ByVal lstEle As String, ByVal Title As String) As String
        ' With Slash "\", DirSep "-", PosArt "D" and WrtPosArt on, parent "C:\out", element "3"
        ' and title " Intro " give "C:\out\3-D-Intro".
        genDir = parentDir & osgen.Slash & lstEle & osgen.DirSep
        If osgen.WrtPosArt Then
            genDir = genDir & osgen.PosArt & osgen.DirSep
        End If
        genDir = genDir & Trim(Title)

        If osgen.PosArt = "F" Then
            genDir = genDir & ".txt"
        End If

        Return genDir
    End Function

    Sub erstellFile(ByVal dateiname As String)
        Dim fs As System.IO.FileStream
        Dim data As Byte()
        ' The True flag only affects the preamble, which GetBytes does not emit, so the file holds
        ' just the UTF-8 text bytes.
        Dim encoding As New System.Text.UTF8Encoding(True)
        Try
            fs = System.IO.File.Create(dateiname)
            data = encoding.GetBytes("ostoolcm generated file")
            fs.Write(data, 0, data.Length)
            fs.Close()
        Catch ex As Exception
            Console.WriteLine("Error : " & os.PosNow & " create file")
            closer()
            End
        End Try
    End Sub

    Function getAnzEle(ByVal wert As String, ByVal sep As String) As Integer
        ' Counts the characters removed, divided by the separator's length. For example, "1.2.3"
        ' with "." gives 5 - 3 = 2, and "1--2" with "--" gives (4 - 2) / 2 = 1.
        getAnzEle = (Len(wert) - Len(Replace(wert, sep, ""))) \ Len(sep)
    End Function

    Sub ersetzer()
    End Sub

    Function getParent(ByVal wert As String, ByVal sep As String) As String
        Dim MAnz As Integer
        getParent = ""
        MAnz = getAnzEle(wert, sep)
        If MAnz > 0 Then
            Dim P As Integer
            P = 0
            ' Each pass searches from one past the previous hit, so P ends at the last separator;
            ' for "1.2.3" P goes 2 then 4, and Left gives "1.2".
            For i As Integer = 1 To MAnz
                P = P + 1
                P = InStr(P, wert, sep)
            Next
            getParent = Left(wert, P - 1)
        Else : getParent = wert
        End If
    End Function

    'last element
    Function getLastEle(ByVal wert As String, ByVal sep As String) As String
        Dim MAnz As Integer
        Dim lenSep As Integer

        lenSep = Len(sep)
        MAnz = getAnzEle(wert, sep)
        If MAnz > 0 Then
            Dim P As Integer
            P = 0
            For i As Integer = 1 To MAnz
                P = P + 1
                P = InStr(P, wert, sep)
            Next
            ' Skips everything up to the end of the last separator: "1.2.3" gives 5 - (4 + 1 - 1)
            ' = 1 character, "3", and "1--2" with "--" gives 4 - 3 = 1, "2".
            getLastEle = Right(wert, Len(wert) - (P + lenSep - 1))
        Else : getLastEle = wert
        End If
    End Function

    Function findPos(ByVal objSheet As Worksheet, ByVal col As Integer, ByVal row As Integer, ByVal wertSearch As String) As Integer
        Dim val As String
        Dim rw As Integer
        rw = row
        findPos = 0
        ' Cell values are held as String, so a numeric cell is compared by its text form.
        val = objSheet.Cells(rw, col).Value
        While Not IsNothing(val)
            If val = wertSearch Then
                findPos = rw
                Exit While
            End If
            rw = rw - 1
            If rw < 1 Then Exit While
            val = objSheet.Cells(rw, col).Value
        End While

        If findPos = 0 Then
            rw = row + 1
            val = objSheet.Cells(rw, col).Value
            While Not IsNothing(val)
                If val = wertSearch Then
                    findPos = rw
                    Exit While
                End If
                rw = rw + 1
                val = objSheet.Cells(rw, col).Value
            End While
        End If

    End Function
    Sub ForceExcelToQuit()
        ' Save and Close are in their own Try, so a failure there still lets Quit run; all errors
        ' in this routine are ignored.
        Try
            objWorkbook.Save()
            objWorkbook.Close()
        Catch e As Exception

        End Try

        Try
            objExcel.Quit()
        Catch e As Exception

        End Try

    End Sub

    Sub closer()
        ' Each exit path in Main calls this before End, so the FullPath column is saved to the
        ' copy even when a run stops early.
        ForceExcelToQuit()
        Console.WriteLine("bye...")

    End Sub

End Module
