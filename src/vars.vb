' Holds process-wide state in a module: data tables, running totals and counters, SQL connection
' settings and the sale date, all public so other code reads and writes them directly. It also
' offers an append-only error log, a helper that indexes table rows by a key column, and a
' one-line dat file holding the server name. ReadDatFile and WriteDatFile need strDatFile to be
' set before they are called.
Imports System.IO
Imports System.Net

Module vars
    Public mlstResourceFiles As New List(Of String)
    Public PdvCta As New DataTable
    Public PdvCdx As New DataTable
    Public PdvPag As New DataTable
    Public decSubTotal As Decimal
    Public decIva As Decimal
    Public decTotal As Decimal
    Public decAbierto As Decimal
    Public decDiasAnt As Decimal
    Public intMax As Integer
    Public intMin As Integer
    Public intTotFol As Integer
    Public intRecs As Integer
    Public intInicial As Integer
    Public intFinal As Integer
    Public intCtasAbierto As Integer
    Public intCtasDiasAnt As Integer
    Public intCtas As Integer
    Public mPathRootBin As String
    Public mStrSQLPdvSvr As String
    Public mStrSQLPdvPas As String
    Public mStrSQLPdvUsr As String
    Public mStrFechaVta As String
    Public mDtFecVta As DateTime

    Public mStr7zMsg As String
    Public mStr7zMsgError As String
    Public mExitCode As Integer

    Public mStrSierraBDBakPath As String = "C:\SierraBDBak\Pdv\"

    Public strDatFile As String
    Public strServerName As String
    Public Sub WriteErrLog(strW As String)
        Try
            Dim logTime As String = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss:fffffff")
            ' The True argument appends rather than overwrites; mPathRootBin is joined without a
            ' separator, so it must already end in one.
            Dim objWriter As New System.IO.StreamWriter(mPathRootBin & "SetPdv_Errors.log", True)
            objWriter.WriteLine(logTime & " >> /> " & strW)
            objWriter.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Each key is the column value passed through CStr; duplicate keys overwrite, so the last row
    ''' wins, e.g. keys "7","7" give one entry holding the second row.
    ''' </summary>
    Public Function BuildIndex(ByVal table As DataTable, ByVal keyColumnIndex As Integer) As Dictionary(Of String, DataRow)
        Dim index = New Dictionary(Of String, DataRow)(table.Rows.Count)
        For Each row As DataRow In table.Rows
            index(CStr(row(keyColumnIndex))) = row
        Next
        Return index
    End Function
    Public Sub WriteDatFile()
        Try
            ' False truncates the file, leaving strServerName as its only line.
            Using outfile As New StreamWriter(strDatFile, False)
                outfile.WriteLine(strServerName)
                outfile.Flush()
                outfile.Close()
            End Using
        Catch ex As Exception
            MsgBox(strDatFile & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Sub
    Public Sub ReadDatFile()
        If (System.IO.File.Exists(strDatFile)) Then
            Try
                Dim arrFileLines = File.ReadAllLines(strDatFile)
                ' An empty file or first line falls back to the bare host name.
                If (arrFileLines.Length = 0) Then arrFileLines = {String.Empty}
                If (arrFileLines(0) = String.Empty) Then
                    arrFileLines(0) = Dns.GetHostName()
                End If
                ' Only the first line is used; any further lines are ignored.
                strServerName = arrFileLines(0)
            Catch ex As Exception
                MsgBox(strDatFile & vbCrLf & vbCrLf & ex.Message)
            End Try
        Else
            Try
                Using outfile As New StreamWriter(strDatFile, False)
                    ' A missing file gets a default of the upper-cased host name with the
                    ' SQLEXPRESS instance on port 1433.
                    outfile.WriteLine(Dns.GetHostName().ToUpper() & "\SQLEXPRESS,1433")
                    outfile.Flush()
                    outfile.Close()
                End Using
                ' The file now exists, so this recursive call takes the read branch once and loads
                ' the default just written.
                ReadDatFile()
            Catch ex As Exception
                MsgBox(strDatFile & vbCrLf & vbCrLf & ex.Message)
            End Try
        End If
    End Sub
End Module
