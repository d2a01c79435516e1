' Each test starts the built program as its users do, mono TorleLor.exe <mode> <date|t>, in a new working
' folder whose TEMP_PATH entry links to the folder itself, with the display, the SQL Server stand-in and the
' FTP server that README.md starts, and reads what the run leaves: the upload, the CSV files and the log.
Public Class JobTests
    Const TempPath As String = "C:\TELVOTRA_TEMP\"
    Const Uploads As String = "/tmp/ftp/httpdocs/MST/"
    Shared ReadOnly Exe As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/TorleLor.exe"))

    Private Shared Function NewFolder() As String
        Dim folder = Directory.CreateTempSubdirectory().FullName
        File.CreateSymbolicLink(Path.Combine(folder, TempPath), ".")
        Return folder
    End Function

    ' Runs the program on the given day, answering each dialog that it opens, in turn, with a typed text and Return.
    Private Shared Sub Run(folder As String, args As String, Optional today As String = "2026-12-15 08:00:00", Optional answers As String() = Nothing)
        For Each upload In Directory.GetFiles(Uploads)
            File.Delete(upload)
        Next
        Using program = Process.Start(New ProcessStartInfo("faketime", $"""{today}"" mono ""{Exe}"" {args}") With {.WorkingDirectory = folder})
            For Each answer In If(answers, {})
                Threading.Thread.Sleep(1500)
                Process.Start("timeout", "30 xdotool search --sync --onlyvisible --name ^TorleLor$").WaitForExit()
                If answer <> "" Then Process.Start("xdotool", {"type", answer}).WaitForExit()
                Process.Start("xdotool", "key Return").WaitForExit()
            Next
            Dim ended = program.WaitForExit(60000)
            If Not ended Then program.Kill(True)
            Assert.True(ended)
            Assert.Equal(0, program.ExitCode)
        End Using
    End Sub

    ' The CSV files in the uploaded zip, by file name.
    Private Shared Function Uploaded(zipName As String) As Dictionary(Of String, String)
        Using zip = ZipFile.OpenRead(Uploads & zipName)
            Return zip.Entries.ToDictionary(Function(e) e.Name, Function(e) New StreamReader(e.Open()).ReadToEnd())
        End Using
    End Function

    Private Shared Function Log(folder As String) As String()
        Return File.ReadAllLines(Path.Combine(folder, TempPath & "ProcessLOG.txt"))
    End Function

    <Fact>
    Public Sub LocalMode_UploadsTheFourBranch1ReportsOfTheDateArgument()
        Dim folder = NewFolder()
        Run(folder, "0 14/12/2026")
        Dim csv = Uploaded("20261214-CSM0.zip")
        Assert.Equal({"SCSM120261214SF.csv", "SCSM120261214SM.csv", "PCSM120261214S.csv", "DCSM120261214SD.csv"}, csv.Keys)
        Assert.Equal("SALE_DATE,CUST_CODE,ITEM,QTY" & vbLf & """14/12/2026"",""MST"",""Coil W one"",""1,5""" & vbLf, csv("SCSM120261214SF.csv"))
        Assert.Equal("TRADE_DATE,MAKER_CODE,MATERIAL,AMOUNT" & vbLf & """14/12/2026"",""MST"",""Steel W one"",""1250,75""" & vbLf, csv("SCSM120261214SM.csv"))
        ' A double quote inside a value is doubled.
        Assert.Equal("PROCESS_DATE,BROKER,COMMISSION" & vbLf & """14/12/2026"",""Broker """"W"""" one"",""15,5""" & vbLf, csv("DCSM120261214SD.csv"))
        ' The matching status holds only the rows filled for the new number, after the clear step removed
        ' the rows left behind for it.
        Assert.Matches("^SEQ_NO,CUT_DATE,BRANCH,CONTRACT,WEIGHT,USER_ID\n""\d+"",""14/12/2026"",""1"",""K-W-101"",""12,5"",""SYSTEM""\n$", csv("PCSM120261214S.csv"))
        Assert.Equal({"Start Process on Date 2026-12-14", "All Process Completed."}, Log(folder).Select(Function(l) l.Substring(22)))
    End Sub

    <Fact>
    Public Sub MergeMode_UploadsTheBranch2ReportsOfTheThreeServers()
        Run(NewFolder(), "1 13/12/2026")
        Dim csv = Uploaded("20261213-CSM1.zip")
        Assert.Equal(12, csv.Count)
        Assert.Equal("""13/12/2026"",""MST"",""Sheet W two"",""4""", csv("SCSM120261213AF.csv").Split(vbLf)(1))
        Assert.Equal("""13/12/2026"",""MST"",""Zinc B two"",""42,125""", csv("SCSM120261213BM.csv").Split(vbLf)(1))
        Assert.Matches("^""\d+"",""13/12/2026"",""2"",""K-I-202"",""9,5"",""SYSTEM""$", csv("PCSM120261213C.csv").Split(vbLf)(1))
        Assert.Equal("""13/12/2026"",""Broker I four"",""0,5""", csv("DCSM120261213CD.csv").Split(vbLf)(1))
    End Sub

    <Fact>
    Public Sub NoArguments_RunsLocalModeForYesterday()
        Run(NewFolder(), "", "2027-03-02 08:00:00")
        Assert.Equal(4, Uploaded("20270301-CSM0.zip").Count)
    End Sub

    <Fact>
    Public Sub TypedDate_IsAskedAgainAfterATextThatIsNoDate()
        Run(NewFolder(), "0 t", answers:={"no date", "13/12/2026"})
        Assert.Contains("Sheet W one", Uploaded("20261213-CSM0.zip")("SCSM120261213SF.csv"))
    End Sub

    <Fact>
    Public Sub EmptyAnswerOrAnArgumentThatIsNoDate_EndsWithoutAReport()
        For Each args In {"0 t", "0 31/02/2026"}
            Dim folder = NewFolder()
            Run(folder, args, answers:={""})
            Assert.Single(Directory.GetFileSystemEntries(folder))
            Assert.Empty(Directory.GetFiles(Uploads))
        Next
    End Sub

    <Fact>
    Public Sub AnotherMode_EndsWithTheZipErrorInTheLogAndUploadsNothing()
        Dim folder = NewFolder()
        Run(folder, "2 14/12/2026")
        Assert.Contains("SCSM120261214AF.csv", Log(folder).Last())
        Assert.Empty(Directory.GetFiles(Uploads))
    End Sub

    <Fact>
    Public Sub FirstOfTheMonth_DeletesTheOldCsvAndZipFilesAndKeepsTheLog()
        Dim folder = NewFolder()
        For Each name In {"SCSM120261130SF.csv", "20261130-CSM0.zip", "ProcessLOG.txt"}
            File.WriteAllText(Path.Combine(folder, TempPath & name), "old" & vbLf)
        Next
        Run(folder, "0", "2027-01-01 08:00:00")
        Assert.False(File.Exists(Path.Combine(folder, TempPath & "SCSM120261130SF.csv")))
        Assert.False(File.Exists(Path.Combine(folder, TempPath & "20261130-CSM0.zip")))
        Assert.Equal({"old", "Start Process on Date 2026-12-31", "Clear Old Temporary File complted.", "All Process Completed."},
                     Log(folder).Select(Function(l) If(l = "old", l, l.Substring(22))))
    End Sub
End Class
