' Runs an unattended daily export. On load it picks a process date: yesterday by default, or one
' taken from the command line or a prompt. A background worker then runs four stored-procedure
' reports per database, writes each one as a CSV in the temp folder, zips the CSVs and uploads the
' zip by FTP. Command-line argument 1 chooses between one local database (suffix S) and three
' merged databases (suffixes A, B, C), and argument 2 can override the date. The FTP host and
' credentials are read from a table and decrypted; progress drives the progress bar and the
' outcome is appended to a log before the program ends.
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports Ionic.Zip
Imports EnterpriseDT.Net.Ftp
Public Class Form1
    ''' <summary>
    ''' Read from the application settings and spliced into each of the four connection strings in
    ''' Form1_Load.
    ''' </summary>
    Dim CFUser As String = Configuration.ConfigurationManager.AppSettings("CFUser")
    Dim CFPasswd As String = Configuration.ConfigurationManager.AppSettings("CFPasswd")

    ''' <summary>
    ''' Connections A and S get identical strings in Form1_Load. S serves local mode; A, B and C
    ''' serve merge mode, and the FTP details come from A in merge mode and from S otherwise.
    ''' </summary>
    Dim sqlconn_A As New SqlConnection
    Dim sqlconn_B As New SqlConnection
    Dim sqlconn_C As New SqlConnection
    Dim sqlconn_S As New SqlConnection

    ''' <summary>
    ''' Holds the generated CSVs, the zip and the process log; Form1_Load creates it when missing.
    ''' </summary>
    Const TEMP_PATH As String = "C:\TELVOTRA_TEMP\"

    ''' <summary>
    ''' Looks up one CS_FTP row by address, takes the server from the IP column and decrypts the
    ''' stored user name and password with the fixed key and IV. The connection is only configured
    ''' here; DoWork connects it later.
    ''' </summary>
    Private Function GetFTPConnection(ByVal sqlconn As SqlConnection) As FTPConnection
        Dim ftpConn As New FTPConnection
        Dim key, iv As String
        key = "<encryption-key>"
        iv = "<encryption-iv>"
        Dim enCrp As New Encrpytion.RijndaelEnhanced(key, iv)
        Try
            sqlconn.Open()
            Dim sqlcmd As SqlCommand = sqlconn.CreateCommand
            sqlcmd.CommandText = "select [ADDRESS], [USER_NAME], [PASSWORD], [IP] FROM CS_FTP WHERE [ADDRESS] = @ADDRESS"
            sqlcmd.Parameters.AddWithValue("@ADDRESS", "www.vendor.example")
            Dim sqldrd As SqlDataReader = sqlcmd.ExecuteReader
            ' Only the first matching row is used. With no row, the connection comes back with no
            ' server address or credentials set.
            If sqldrd.Read Then
                ftpConn.ServerAddress = sqldrd("IP").ToString
                ftpConn.UserName = enCrp.Decrypt(sqldrd("USER_NAME").ToString)
                ftpConn.Password = enCrp.Decrypt(sqldrd("PASSWORD").ToString)
            End If
        Catch ex As Exception
            ' On any error the message is shown and Nothing is returned; the Finally block still
            ' closes the connection first.
            MsgBox(ex.Message)
            Return Nothing
        Finally
            sqlconn.Close()
        End Try
        Return ftpConn
    End Function

    Private Sub AddLog(ByVal msg As String)
        ' Each call appends one line stamped dd/MM/yyyy HH:mm:ss to ProcessLOG.txt and creates the
        ' file on first use.
        File.AppendAllText(TEMP_PATH & "ProcessLOG.txt", DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss - ") & msg & vbNewLine)
    End Sub

    ''' <summary>
    ''' Writes a header of column names, then one line per row, joined by sepChar. The writer is
    ''' closed in Finally, so a failure partway still releases the file.
    ''' </summary>
    Private Sub DataTable2CSV(ByVal table As DataTable, ByVal filename As String, ByVal sepChar As String)
        Dim writer As System.IO.StreamWriter = Nothing
        Try
            writer = New System.IO.StreamWriter(filename)

            ' first write a line with the columns name
            Dim sep As String = ""
            Dim builder As New System.Text.StringBuilder
            For Each col As DataColumn In table.Columns
                ' sep is empty before the first name and sepChar after it, so no line starts with
                ' a separator. Header names are not quoted.
                builder.Append(sep).Append(col.ColumnName)
                sep = sepChar
            Next
            writer.WriteLine(builder.ToString())

            ' then write all the rows
            For Each row As DataRow In table.Rows
                sep = ""
                builder = New System.Text.StringBuilder
                For Each col As DataColumn In table.Columns
                    ' Every value is wrapped in double quotes, and a double quote inside it is doubled.
                    ' Under fr-FR a decimal such as 1,5 contains the "," separator, and the quotes keep
                    ' it in one field.
                    builder.Append(sep).Append("""" & Replace(row(col.ColumnName) & "", """", """""") & """")
                    sep = sepChar
                Next
                writer.WriteLine(builder.ToString())
            Next
        Finally
            If writer IsNot Nothing Then writer.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs four reports against one database and writes each to TEMP_PATH as prefix + NameDate +
    ''' Suffix + letter; with Suffix "A", report 1 becomes SCSM1&lt;NameDate&gt;AF.csv. Progress
    ''' moves from BaseProgress to BaseProgress + IncreseProgress in quarters. An empty connection
    ''' string skips the database entirely.
    ''' </summary>
    Private Sub GenReport(ByVal SqlConn As SqlConnection, ByVal Suffix As String, ByVal Branch As String, ByVal ParamDate As String, ByVal NameDate As String, ByVal BaseProgress As Integer, ByVal IncreseProgress As Integer)
        If SqlConn.ConnectionString <> "" Then

            'Report 1 : Beta for Customer
            Dim SCSM0Adapter As New SqlDataAdapter
            SCSM0Adapter.SelectCommand = SqlConn.CreateCommand
            SCSM0Adapter.SelectCommand.CommandType = CommandType.StoredProcedure
            SCSM0Adapter.SelectCommand.CommandText = "[UP_CSA016_XLS]"
            ' CommandTimeout is in seconds, so 360000 allows 100 hours for the procedure.
            SCSM0Adapter.SelectCommand.CommandTimeout = 360000

            SCSM0Adapter.SelectCommand.Parameters.AddWithValue("@p_BDate", ParamDate)
            SCSM0Adapter.SelectCommand.Parameters.AddWithValue("@p_EDate", ParamDate)
            SCSM0Adapter.SelectCommand.Parameters.AddWithValue("@p_CustCode", "MST")
            SCSM0Adapter.SelectCommand.Parameters.AddWithValue("@p_OPT1", "2")
            SCSM0Adapter.SelectCommand.Parameters.AddWithValue("@p_BRANCH", Branch)

            ' The output parameter is declared for the procedure but its value is never read.
            SCSM0Adapter.SelectCommand.Parameters.Add("@totalRow", SqlDbType.Int)
            SCSM0Adapter.SelectCommand.Parameters("@totalRow").Direction = ParameterDirection.Output

            Dim SCSM0DataTable As New DataTable
            SCSM0Adapter.Fill(SCSM0DataTable)
            DataTable2CSV(SCSM0DataTable, TEMP_PATH & "SCSM1" & NameDate & Suffix & "F.csv", ",")
            ' The division yields a Double that is rounded to an Integer for ReportProgress. With
            ' Base 0 and Increase 90 the quarter marks are 22.5, 45, 67.5 and 90, reported as 22,
            ' 45, 68 and 90.
            BackgroundWorker1.ReportProgress(BaseProgress + (IncreseProgress / 4))

            'Report 2 : Beta3(Money)
            Dim SCSM1Adapter As New SqlDataAdapter
            SCSM1Adapter.SelectCommand = SqlConn.CreateCommand
            SCSM1Adapter.SelectCommand.CommandType = CommandType.StoredProcedure
            SCSM1Adapter.SelectCommand.CommandText = "[UP_CSR034_MST]"
            SCSM1Adapter.SelectCommand.CommandTimeout = 360000

            SCSM1Adapter.SelectCommand.Parameters.AddWithValue("@p_BDate", ParamDate)
            SCSM1Adapter.SelectCommand.Parameters.AddWithValue("@p_EDate", ParamDate)
            SCSM1Adapter.SelectCommand.Parameters.AddWithValue("@p_maker_code", "MST")
            SCSM1Adapter.SelectCommand.Parameters.AddWithValue("@p_mc_code", "0")
            SCSM1Adapter.SelectCommand.Parameters.AddWithValue("@p_mat_code", "0")
            SCSM1Adapter.SelectCommand.Parameters.AddWithValue("@p_BRANCH", Branch)

            Dim SCSM1DataTable As New DataTable
            SCSM1Adapter.Fill(SCSM1DataTable)
            DataTable2CSV(SCSM1DataTable, TEMP_PATH & "SCSM1" & NameDate & Suffix & "M.csv", ",")
            BackgroundWorker1.ReportProgress(BaseProgress + (IncreseProgress / 2))

            'Get CutDateSeq
            Dim CutDateSeq As String = ""
            ' The adapters open and close the connection themselves around Fill, but
            ' ExecuteNonQuery needs it open, so it is opened explicitly here and closed after the
            ' clear step.
            SqlConn.Open()
            Dim Seqcmd As SqlCommand
            Seqcmd = SqlConn.CreateCommand()
            Seqcmd.CommandType = CommandType.StoredProcedure
            Seqcmd.CommandText = "[SEQ__CSR038_SEQNO]"
            Seqcmd.Parameters.Add("@p_seqNo", SqlDbType.VarChar, 50)
            Seqcmd.Parameters("@p_seqNo").Direction = ParameterDirection.Output
            Seqcmd.ExecuteNonQuery()
            ' The sequence number comes back in the output parameter and is kept for report 3.
            CutDateSeq = Seqcmd.Parameters("@p_seqNo").Value
            ' The same command is reused; switching the parameter to Input sends the sequence
            ' number just returned to the clear procedure.
            Seqcmd.CommandText = "[UP_CSR038_CLEAR]"
            Seqcmd.Parameters("@p_seqNo").Direction = ParameterDirection.Input
            Seqcmd.ExecuteNonQuery()
            SqlConn.Close()

            'Report 3 : Matching Status
            Dim PCSM1Adapter As New SqlDataAdapter
            PCSM1Adapter.SelectCommand = SqlConn.CreateCommand
            PCSM1Adapter.SelectCommand.CommandType = CommandType.StoredProcedure
            PCSM1Adapter.SelectCommand.CommandText = "[UP_CSR038_MST]"
            PCSM1Adapter.SelectCommand.CommandTimeout = 360000

            ' Report 3 is tied to the sequence number fetched and cleared above, so that block has
            ' to run before this fill.
            PCSM1Adapter.SelectCommand.Parameters.AddWithValue("@p_seqNo", CutDateSeq)
            PCSM1Adapter.SelectCommand.Parameters.AddWithValue("@p_CutDate", ParamDate)
            PCSM1Adapter.SelectCommand.Parameters.AddWithValue("@p_BRANCH", Branch)
            PCSM1Adapter.SelectCommand.Parameters.AddWithValue("@p_userId", "SYSTEM")

            Dim PCSM1DataTable As New DataTable
            PCSM1Adapter.Fill(PCSM1DataTable)
            DataTable2CSV(PCSM1DataTable, TEMP_PATH & "PCSM1" & NameDate & Suffix & ".csv", ",")
            BackgroundWorker1.ReportProgress(BaseProgress + (IncreseProgress / 4 * 3))

            'Report 4 : Broker Commission Payable
            Dim DCSM1Adapter As New SqlDataAdapter
            DCSM1Adapter.SelectCommand = SqlConn.CreateCommand
            DCSM1Adapter.SelectCommand.CommandType = CommandType.StoredProcedure
            DCSM1Adapter.SelectCommand.CommandText = "[UP_CSR08L_MST]"
            DCSM1Adapter.SelectCommand.CommandTimeout = 360000

            DCSM1Adapter.SelectCommand.Parameters.AddWithValue("@PROCESS_DATE", ParamDate)
            DCSM1Adapter.SelectCommand.Parameters.AddWithValue("@p_BRANCH", Branch)

            Dim DCSM1DataTable As New DataTable
            DCSM1Adapter.Fill(DCSM1DataTable)
            DataTable2CSV(DCSM1DataTable, TEMP_PATH & "DCSM1" & NameDate & Suffix & "D.csv", ",")

            BackgroundWorker1.ReportProgress(BaseProgress + (IncreseProgress))
        Else
            'Nothing to Do!
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The culture is set to fr-FR so the date prompt and Date.Parse read day/month order and
        ' CSV values are formatted under this culture.
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("fr-FR")
        sqlconn_A.ConnectionString = "packet size=4096;user id=" & CFUser & ";Password=" & CFPasswd & ";data source=CSMW;persist security info=False;initial catalog=CSMetal_EVDANO"
        sqlconn_B.ConnectionString = "packet size=4096;user id=" & CFUser & ";Password=" & CFPasswd & ";data source=CSMB;persist security info=False;initial catalog=CSMetal_BLANKING"
        sqlconn_C.ConnectionString = "packet size=4096;user id=" & CFUser & ";Password=" & CFPasswd & ";data source=CSMI;persist security info=False;initial catalog=CSMetal_BOI"
        sqlconn_S.ConnectionString = "packet size=4096;user id=" & CFUser & ";Password=" & CFPasswd & ";data source=CSMW;persist security info=False;initial catalog=CSMetal_EVDANO"

        If Not Directory.Exists(TEMP_PATH) Then
            Directory.CreateDirectory(TEMP_PATH)
        End If

        Dim ProcessDate, ProcessDateShow As String
        ' By default the process date is yesterday in three forms: dd/MM/yyyy for the label,
        ' yyyy-MM-dd for the procedures and yyyyMMdd for the file names.
        LblDate.Text = DateTime.Now.AddDays(-1).ToString("dd/MM/yyyy")
        ProcessDate = DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd")
        ProcessDateShow = DateTime.Now.AddDays(-1).ToString("yyyyMMdd")

        Dim args As String() = Environment.GetCommandLineArgs

        ' args(0) is the executable path, so args(2) is the second argument that follows it.
        If args.Length > 2 Then
            Try
                'AutoReport.exe 1 t ****** t = input by daily
                If args(2) = "t" Then
                    Dim InputdDate As String
                    Dim OutputDate As Date
                    ' An empty reply, including Cancel, ends the program at once; otherwise the
                    ' prompt repeats until the text parses as a date.
                    InputdDate = InputBox("Input Process Date (DD/MM/YYYY format)")
                    If InputdDate = "" Then
                        End
                    End If
                    While Date.TryParse(InputdDate, OutputDate) = False
                        InputdDate = InputBox("Input Process Date (DD/MM/YYYY format)")
                        If InputdDate = "" Then
                            End
                        End If
                    End While
                    ProcessDate = OutputDate.ToString("yyyy-MM-dd")
                    ProcessDateShow = OutputDate.ToString("yyyyMMdd")
                    LblDate.Text = OutputDate.ToString("dd/MM/yyyy")
                ElseIf args(2).Length >= 10 Then
                    Dim OutputDate As Date
                    OutputDate = Date.Parse(args(2))
                    ProcessDate = OutputDate.ToString("yyyy-MM-dd")
                    ProcessDateShow = OutputDate.ToString("yyyyMMdd")
                    LblDate.Text = OutputDate.ToString("dd/MM/yyyy")
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                End
            End Try
        End If

        AddLog("Start Process on Date " & ProcessDate)

        ' On the first day of the month every .csv and .zip in the temp folder is deleted before
        ' the new run; the log file is kept.
        If DateTime.Now.Day = 1 Then
            Dim files() As String = Directory.GetFiles(TEMP_PATH)
            For Each filePath As String In files
                If Path.GetExtension(filePath) = ".csv" Or Path.GetExtension(filePath) = ".zip" Then
                    File.Delete(filePath)
                End If
            Next
            AddLog("Clear Old Temporary File complted.")
        End If

        ' The worker reads the array by position: index 0 is the procedure date and index 1 is the
        ' file-name stamp.
        BackgroundWorker1.RunWorkerAsync(New String() {ProcessDate, ProcessDateShow})
    End Sub

    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' Culture is per thread, so the worker sets fr-FR again for its own parsing and
        ' formatting.
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("fr-FR")
        Dim params() As String = e.Argument
        Dim ParamDate As String = params(0)
        Dim NameDate As String = params(1)

        Dim args As String() = Environment.GetCommandLineArgs
        Dim Merge As String = "1"

        ' "0" or no argument means local mode on S; "1" means merge mode across A, B and C.
        If args.Length > 1 Then
            If args(1) = "0" Then 'Local
                FtpConnection1 = GetFTPConnection(sqlconn_S)
                ' Local mode spans progress 0 to 90; the final 100 is reported only after the
                ' upload.
                GenReport(sqlconn_S, "S", "1", ParamDate, NameDate, 0, 90)
                Merge = "0"
            ElseIf args(1) = "1" Then 'Merge
                FtpConnection1 = GetFTPConnection(sqlconn_A)
                ' The three databases take 0–30, 30–60 and 60–90 of the progress bar in turn.
                GenReport(sqlconn_A, "A", "2", ParamDate, NameDate, 0, 30)
                GenReport(sqlconn_B, "B", "2", ParamDate, NameDate, 30, 30)
                GenReport(sqlconn_C, "C", "2", ParamDate, NameDate, 60, 30)
            End If
        Else 'Local
            FtpConnection1 = GetFTPConnection(sqlconn_S)
            GenReport(sqlconn_S, "S", "1", ParamDate, NameDate, 0, 90)
            Merge = "0"
        End If

        Dim ZipFileName As String = ""
        Dim ClZipFileName As String = ""

        ' These paths must match the names GenReport builds for the same suffixes, or AddFile
        ' cannot find the files.
        If Merge = "0" Then
            ZipFileName = TEMP_PATH & NameDate & "-CSM0.zip"
            ClZipFileName = NameDate & "-CSM0.zip"
            Using zip1 As ZipFile = New ZipFile()
                ' The "\" directory argument puts each CSV at the root of the archive, without the
                ' temp folder path.
                zip1.AddFile(TEMP_PATH & "SCSM1" & NameDate & "SF.csv", "\")
                zip1.AddFile(TEMP_PATH & "SCSM1" & NameDate & "SM.csv", "\")
                zip1.AddFile(TEMP_PATH & "PCSM1" & NameDate & "S.csv", "\")
                zip1.AddFile(TEMP_PATH & "DCSM1" & NameDate & "SD.csv", "\")
                zip1.Save(ZipFileName)
            End Using
        Else
            ZipFileName = TEMP_PATH & NameDate & "-CSM1.zip"
            ClZipFileName = NameDate & "-CSM1.zip"
            Using zip1 As ZipFile = New ZipFile()
                zip1.AddFile(TEMP_PATH & "SCSM1" & NameDate & "AF.csv", "\")
                zip1.AddFile(TEMP_PATH & "SCSM1" & NameDate & "AM.csv", "\")
                zip1.AddFile(TEMP_PATH & "PCSM1" & NameDate & "A.csv", "\")
                zip1.AddFile(TEMP_PATH & "DCSM1" & NameDate & "AD.csv", "\")
                zip1.AddFile(TEMP_PATH & "SCSM1" & NameDate & "BF.csv", "\")
                zip1.AddFile(TEMP_PATH & "SCSM1" & NameDate & "BM.csv", "\")
                zip1.AddFile(TEMP_PATH & "PCSM1" & NameDate & "B.csv", "\")
                zip1.AddFile(TEMP_PATH & "DCSM1" & NameDate & "BD.csv", "\")
                zip1.AddFile(TEMP_PATH & "SCSM1" & NameDate & "CF.csv", "\")
                zip1.AddFile(TEMP_PATH & "SCSM1" & NameDate & "CM.csv", "\")
                zip1.AddFile(TEMP_PATH & "PCSM1" & NameDate & "C.csv", "\")
                zip1.AddFile(TEMP_PATH & "DCSM1" & NameDate & "CD.csv", "\")
                zip1.Save(ZipFileName)
            End Using
        End If

        ' Up to five connect attempts are made, one right after another with no delay between
        ' them. The error of the fifth ends the run.
        Dim trycount As Integer = 5
        While trycount > 0
            Try
                FtpConnection1.Connect()
            Catch ex As Exception
                trycount -= 1
                If trycount = 0 Then Throw
                Continue While
            End Try
            Exit While
        End While
        ' The zip goes to a fixed server folder under its bare file name, without the local temp
        ' path.
        FtpConnection1.ServerDirectory = "/httpdocs/MST"
        FtpConnection1.UploadFile(ZipFileName, ClZipFileName)
        FtpConnection1.Close()
        BackgroundWorker1.ReportProgress(100)
    End Sub

    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        ' Runs on the UI thread, so the worker's progress values reach the bar here.
        ProgressBar1.Value = e.ProgressPercentage
    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' Both branches end the program after logging, so a failure in the worker is recorded only
        ' in the log file.
        If Not (e.Error Is Nothing) Then
            AddLog(e.Error.Message)
            End
        Else
            AddLog("All Process Completed.")
            End
        End If
    End Sub
End Class
