' Lets a user open a zipped daily sales backup, attach its SQL Server database, renumber the
' folios of its PdvCta rows and write the result back into a zip. Loading runs on BGWLeer:
' CargaVenta drops earlier working databases, extracts the archive under tmpBD, attaches the
' files, reads PdvCta into the shared table and computes totals. Renumbering happens in memory in
' ProcesarRango whenever the start folio is confirmed, wrapping after 999999. Saving runs on
' BGWGrabar: ModificaRegistros writes the new folios in one transaction, then the database is
' re-read and detached, the original zip is moved aside, the folder is zipped again and, if
' chosen, a folio is stored in BdPdv. Both workers pass progress to the UI through intBar and
' strMsg, and the databases this form attaches are dropped again before the next load and on
' close.
Imports System.IO
Imports System.Data.SqlClient

Public Class FrmSetPdv
    ''' <summary>
    ''' Backup paths below are computed in GrabarVenta and read by BGWGrabar_DoWork; strFolderBK is
    ''' the Original_SetPdv folder beside the opened zip.
    ''' </summary>
    Private strFolderBK As String
    Private strNameBk As String
    ''' <summary>
    ''' strFileNameBk is the original zip's name inside strFolderBK; strFileNameBk_T is that name
    ''' with a _yyyyMMdd_HHmmss suffix, used when strFileNameBk already exists so an earlier backup
    ''' is kept.
    ''' </summary>
    Private strFileNameBk As String
    Private strFileNameBk_T As String
    ''' <summary>
    ''' Both are derived from the sale date mDtFecVta in GrabarVenta; strDbNameNew must equal the
    ''' name CargaVenta attached for the save to reach the loaded data.
    ''' </summary>
    Private strDbNameNew As String
    Private strNewZipName As String
    ''' <summary>
    ''' Name of the database attached by the current load, derived from the archive file name in
    ''' CargaVenta.
    ''' </summary>
    Private strDBName As String
    Private strBKFile As String
    ''' <summary>
    ''' Full path chosen in the open dialog; BGWLeer loads it and GrabarVenta derives the backup
    ''' paths from it.
    ''' </summary>
    Private strBKFilePath As String
    ''' <summary>
    ''' Outcome of the last worker run: each start resets it to False and only a fully completed
    ''' path sets it True, which the RunWorkerCompleted handlers read.
    ''' </summary>
    Private bolProc As Boolean
    ''' <summary>
    ''' strMsg and intBar carry status text and bar value from the worker threads to the
    ''' ProgressChanged handlers; strMsg also prefixes error dialogs and, after a save, holds the
    ''' text the completion handler shows as a warning.
    ''' </summary>
    Private strMsg As String
    Private intBar As Integer
    ''' <summary>
    ''' Column names that FormatoDgvOrder1 keeps visible, formats as N2 or aligns right; PrepLists
    ''' fills them.
    ''' </summary>
    Private listVisible As New List(Of String)
    Private listN2 As New List(Of String)
    Private listRight As New List(Of String)
    ''' <summary>
    ''' Databases attached by loads; each is dropped before the next load and when the form closes.
    ''' </summary>
    Private listAttachedDB As New List(Of String)
    ''' <summary>
    ''' Last folio of the renumbered range, set by ProcesarRango and written to BdPdv on save when
    ''' ChkPdv is checked.
    ''' </summary>
    Private intFolioPdv As Integer

    Private Sub FrmSetPdv_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TxbSQLSvr.Text = System.Net.Dns.GetHostName & "\SQLEXPRESS,1433"

        ' mPathRootBin is the working directory plus a trailing backslash; tmpBD, z7za.exe and the
        ' settings file all resolve against it.
        mPathRootBin = CurDir() & "\"
        ' The settings file shares the executable's base name with a .dat extension.
        strDatFile = mPathRootBin & "\" & Path.GetFileNameWithoutExtension(Application.ExecutablePath) & ".dat"
        ReadDatFile()
        ' SETPDV_BAKPATH, when set, replaces the backup root (it must end with a path separator).
        If Environ("SETPDV_BAKPATH") <> "" Then mStrSierraBDBakPath = Environ("SETPDV_BAKPATH")

        ' Replaces the host-name default with strServerName as left after ReadDatFile.
        TxbSQLSvr.Text = strServerName

        ' Editing buttons stay off until a load succeeds; BGWLeer_RunWorkerCompleted enables
        ' BtnMod.
        BtnMod.Enabled = False
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        ChkPdv.Checked = False
        ChkPdv.Enabled = False

        ' Runs during load so the embedded files are on disk before a load or save can launch
        ' them.
        GetResources()
    End Sub

    Public Sub LeerVenta()
        ' These connection settings are read by every database helper in this form, so they are
        ' refreshed from the textbox on each load.
        mStrSQLPdvSvr = TxbSQLSvr.Text.Trim
        mStrSQLPdvUsr = "sa"
        mStrSQLPdvPas = "<password>"

        If BGWLeer.IsBusy Then
            ' El proceso ya se está ejecutando, no hacer nada
            Exit Sub
        End If

        ' Progress and bolProc are reset on the UI thread before the worker starts, so a run that
        ' stops early leaves bolProc False for BGWLeer_RunWorkerCompleted.
        Pb1.Value = 0
        Pb1.Maximum = 100
        LblMsg.Text = ""
        bolProc = False

        ' Iniciar el proceso asíncronamente solo si no está en ejecución
        If Not BGWLeer.IsBusy Then
            ' Progress reporting has to be enabled before RunWorkerAsync, because ReportProgress
            ' inside CargaVenta throws when it is off.
            BGWLeer.WorkerReportsProgress = True
            BGWLeer.WorkerSupportsCancellation = True
            BGWLeer.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Runs on the BGWLeer thread: drops earlier working databases, extracts the chosen zip into
    ''' tmpBD\&lt;name&gt;, attaches and reads it, reporting each stage through intBar and strMsg.
    ''' </summary>
    Public Function CargaVenta(strFile As String) As Boolean
        Dim strFecha As String
        Try
            ' Example: BKyyyyMMdd.zip or BKyyyyMMdd_2.zip trims to BKyyyyMMdd, and removing BK
            ' then gives the database name BDPdvyyyyMMdd.
            strFecha = Path.GetFileNameWithoutExtension(strFile) ' BKyyyyMMdd
            Try
                ' A name shorter than ten characters makes Substring throw; the empty Catch keeps
                ' the whole name.
                strFecha = strFecha.Substring(0, 10) ' 10 caracteres
            Catch ex As Exception

            End Try

            ' Replace removes every BK in the name, not only the prefix.
            strFecha = strFecha.Replace("BK", "")
            strDBName = "BDPdv" & strFecha
            intBar = 0
            strMsg = "Separando BD anterior."
            ' ProgressChanged ignores the percentage passed here and shows intBar and strMsg as
            ' they are when it runs on the UI thread, so a quick later stage can overwrite an
            ' earlier one before it is drawn.
            BGWLeer.ReportProgress(100)

            Try
                ' Desmontajes de BD, Archivos y Carpetas.
                For Each itm As String In listAttachedDB
                    SQLCmdDrop(itm)
                Next

                ' Clears the previous extraction; a missing folder throws into the empty Catch and
                ' loading continues.
                Directory.Delete(mPathRootBin & "tmpBD\", True)
            Catch ex As Exception
            End Try

            ' When the archive is missing nothing else runs; bolProc stays False and the
            ' completion handler reports an error.
            If File.Exists(strFile) Then

                ' creando carpetas para archivos y bd
                Directory.CreateDirectory(mPathRootBin & "tmpBD\")
                ' Any database with the target name is dropped first so CREATE ... FOR ATTACH does
                ' not collide; SQLCmdDrop returns True whenever its call completes, whether or not
                ' such a database existed.
                If SQLCmdDrop(strDBName) Then
                    intBar = 16
                    strMsg = "Extrayendo archivos."
                    BGWLeer.ReportProgress(100)

                    ' SQLCmdAttach looks for the files under a bdpdv folder inside this target, so
                    ' the archive must hold that folder and extraction keeps its paths.
                    If Extract7z(strFile, mPathRootBin & "tmpBD\" & strDBName) Then
                        intBar = 32
                        strMsg = "Adjuntando BD."
                        BGWLeer.ReportProgress(100)

                        If SQLCmdAttach(strDBName) Then
                            'guardar.
                            listAttachedDB.Add(strDBName)

                            intBar = 48
                            strMsg = "Leyendo Informacion."
                            BGWLeer.ReportProgress(100)

                            ' Fills PdvCta and reads the sale date into mDtFecVta, which later
                            ' names the save target.
                            If ReadSQLDb(strDBName) Then
                                intBar = 64
                                strMsg = "Separando BD."
                                BGWLeer.ReportProgress(100)

                                intBar = 80
                                strMsg = "Calculando Totales."
                                BGWLeer.ReportProgress(100)
                                ' Fills the totals and folio range that the completion handler
                                ' copies into the textboxes.
                                CalcTotales()

                                intBar = 100
                                strMsg = "Finalizando."
                                BGWLeer.ReportProgress(100)
                                bolProc = True
                            Else
                                MsgBox("Error al leer Base de datos")
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' The result is always True; success reaches the UI only through bolProc.
        Return True
    End Function
    ''' <summary>
    ''' Loads PdvCta and the sale date from the named database into shared state; any exception
    ''' shows a dialog and returns False.
    ''' </summary>
    Public Function ReadSQLDb(strDBName As String) As Boolean
        Dim resultado As Boolean = True
        Dim bdCmd As String
        PdvCdx = New DataTable
        PdvCta = New DataTable
        PdvPag = New DataTable
        Dim dtPdvPrm As New DataTable

        Dim connString As String = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";database=" & strDBName

        Try
            Using Conn As New SqlConnection(connString)
                Conn.Open()

                bdCmd = "SELECT * FROM dbo.PdvCta ORDER BY PdvCta_Fol"
                Using Adp As New SqlDataAdapter(bdCmd, Conn)
                    ' FillSchema brings column types and key from the server; PdvCta_Tot is added
                    ' after it and before Fill, so Fill leaves it at its default 0 for the loop
                    ' below.
                    Adp.FillSchema(PdvCta, SchemaType.Source)
                    PdvCta.Columns.Add("PdvCta_Tot", GetType(Decimal)).DefaultValue = 0
                    Adp.Fill(PdvCta)
                End Using

                For Each dtr As DataRow In PdvCta.Rows
                    ' Row total is subtotal plus tax, e.g. 100.00 + 16.00 gives 116.00; PdvCta_Tot
                    ' lives only in memory and ModificaRegistros does not write it.
                    dtr("PdvCta_Tot") = dtr("PdvCta_Sub") + dtr("PdvCta_Iva")
                Next

                bdCmd = "SELECT * FROM dbo.PdvPrm"
                Using Adp As New SqlDataAdapter(bdCmd, Conn)
                    Adp.Fill(dtPdvPrm)
                End Using

                ' Only the first PdvPrm row is read. An unparsable value makes TryParse set
                ' mDtFecVta to Date.MinValue, so mStrFechaVta becomes 00010101; a DBNull makes
                ' CStr throw into the inner Catch.
                If dtPdvPrm.Rows.Count > 0 Then
                    Try
                        Try
                            Date.TryParse(CStr(dtPdvPrm.Rows(0).Item("PdvPrm_FecVta")), mDtFecVta)
                            mStrFechaVta = mDtFecVta.ToString("yyyyMMdd")
                        Catch ex As Exception
                            WriteErrLog(strMsg & " - " & ex.Message)
                            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
                        End Try
                    Catch ex As Exception
                        WriteErrLog(strMsg & " - " & ex.Message)
                        MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
                    End Try
                End If


            End Using

            ' Called from either worker's DoWork, IsBusy is True, so binding is skipped here and
            ' done by the RunWorkerCompleted handlers on the UI thread.
            If BGWGrabar.IsBusy Or BGWLeer.IsBusy Then
            Else
                DGVOrders.DataSource = Nothing
                FormatoDgvOrder1(DGVOrders, Color.GreenYellow)
                DGVOrders.DataSource = PdvCta
                FormatoDgvOrder1(DGVOrders, Color.GreenYellow)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            resultado = False
        End Try

        Return resultado
    End Function
    ''' <summary>
    ''' Recomputes sale totals and folio statistics from PdvCta into shared fields; with no rows
    ''' every value stays 0.
    ''' </summary>
    Public Sub CalcTotales()
        Dim objSumFol As Object
        decSubTotal = 0D
        decIva = 0D
        decTotal = 0D

        If PdvCta.Rows.Count > 0 Then
            ' SubTotal
            objSumFol = PdvCta.Compute("Sum(PdvCta_Sub)", " ")
            If IsDBNull(objSumFol) Then decSubTotal = 0 Else decSubTotal = CDec(objSumFol)
            objSumFol = PdvCta.Compute("Sum(PdvCta_Iva)", " ")
            If IsDBNull(objSumFol) Then decIva = 0 Else decIva = CDec(objSumFol)
            decTotal = decSubTotal + decIva

            'BD totales
            objSumFol = PdvCta.Compute("MAX(PdvCta_Fol)", "PdvCta_Fol <> 0")
            If IsDBNull(objSumFol) Then intMax = 0 Else intMax = CInt(objSumFol)
            objSumFol = PdvCta.Compute("MIN(PdvCta_Fol)", "PdvCta_Fol <> 0")
            If IsDBNull(objSumFol) Then intMin = 0 Else intMin = CInt(objSumFol)
            objSumFol = PdvCta.Compute("COUNT(PdvCta_Fol)", "PdvCta_Fol <> 0")
            If IsDBNull(objSumFol) Then intTotFol = 0 Else intTotFol = CInt(objSumFol)
        End If
    End Sub
    ''' <summary>
    ''' Drops a database by name from master; the existence test takes the name as a parameter,
    ''' while the identifier goes inside brackets with ] doubled because DDL names cannot be
    ''' parameters.
    ''' </summary>
    Public Function SQLCmdDrop(dbName As String) As Boolean
        Dim bolResultado As Boolean

        Dim connString As String
        connString = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";"

        Dim exist As Integer
        Dim bdCmd As String = ""
        ' SINGLE_USER WITH ROLLBACK IMMEDIATE ends other sessions and rolls back their work, so
        ' open connections cannot block the DROP.
        bdCmd = "
    USE master

    IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME = @dbName)
    BEGIN
       ALTER DATABASE [" & dbName.Replace("]", "]]") & "]
       SET SINGLE_USER WITH ROLLBACK IMMEDIATE
       DROP DATABASE [" & dbName.Replace("]", "]]") & "]
       SELECT 1
    END
    ELSE
    SELECT 0"

        Try
            Using Conn As New SqlConnection(connString)
                Conn.Open()
                Using Cmd As New SqlCommand(bdCmd, Conn)
                    Cmd.Parameters.AddWithValue("@dbName", dbName)
                    ' The script's last SELECT yields 1 when the database existed and was dropped,
                    ' 0 when it was absent.
                    exist = CInt(Cmd.ExecuteScalar())
                End Using
                Conn.Close()
            End Using

            If exist = 1 Then
                bolResultado = True
            Else
                bolResultado = False
            End If

            bolResultado = True
        Catch ex As Exception
            ' Failures show a dialog titled with the current stage text and return False.
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            bolResultado = False
        End Try

        Return bolResultado
    End Function
    ''' <summary>
    ''' Attaches the extracted data and log files as a new database and makes SA its owner.
    ''' </summary>
    Public Function SQLCmdAttach(dbName As String) As Boolean
        Try
            Dim bdCmd As String
            Dim connString As String
            Dim strFileNameDataMDF As String
            Dim strFileNameLogLDF As String

            ' Files are expected at tmpBD\<dbName>\bdpdv\<base>_Data.MDF and _Log.LDF, where base
            ' is dbName with any _SepPdv removed.
            strFileNameDataMDF = mPathRootBin & "tmpBD\" & dbName & "\bdpdv\" & dbName.Replace("_SepPdv", "") & "_Data.MDF"
            strFileNameLogLDF = mPathRootBin & "tmpBD\" & dbName & "\bdpdv\" & dbName.Replace("_SepPdv", "") & "_Log.LDF"

            ' Each missing file is logged and shown, and the method returns False before
            ' contacting the server.
            If Not File.Exists(strFileNameDataMDF) Then
                WriteErrLog("Archivo " & strFileNameDataMDF & " No Encontrado!!")
                MsgBox("Archivo " & strFileNameDataMDF & " No Encontrado!!")
                SQLCmdAttach = False
                Exit Function
            End If

            If Not File.Exists(strFileNameLogLDF) Then
                WriteErrLog("Archivo " & strFileNameLogLDF & " No Encontrado!!")
                MsgBox("Archivo " & strFileNameLogLDF & " No Encontrado!!")
                SQLCmdAttach = False
                Exit Function
            End If

            'Abrir Conexion.
            connString = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";"
            ' Single quotes in the paths are doubled for the T-SQL literals, and ] in the name is
            ' doubled for the bracketed identifier.
            bdCmd = "
                        USE master

                        CREATE DATABASE [" & dbName.Replace("]", "]]") & "] ON
                        (FILENAME = '" & strFileNameDataMDF.Replace("'", "''") & "'),
                        (FILENAME = '" & strFileNameLogLDF.Replace("'", "''") & "')
                        FOR ATTACH

                        -- Switch owner to system admin
                        ALTER AUTHORIZATION ON DATABASE::[" & dbName.Replace("]", "]]") & "] TO SA"

            Try
                Using Conn As New SqlConnection(connString)
                    Conn.Open()
                    Using Cmd As New SqlCommand(bdCmd, Conn)
                        Cmd.ExecuteNonQuery()
                    End Using
                    Conn.Close()
                End Using

                SQLCmdAttach = True
            Catch ex As Exception
                WriteErrLog(strMsg & " - " & ex.Message)
                MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
                SQLCmdAttach = False
            End Try
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            SQLCmdAttach = False
        End Try
        Return SQLCmdAttach
    End Function
    ''' <summary>
    ''' Detaches the database so its files stay under tmpBD and can be zipped; returns True only
    ''' when the database existed.
    ''' </summary>
    Public Function SQLCmdDetach(dbName As String) As Boolean
        Dim bdCmd As String
        Dim connString As String

        connString = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";"
        ' Switching to SINGLE_USER with rollback and back to MULTI_USER ends other connections
        ' first; the second argument of sp_detach_db, 'true', skips the statistics update.
        bdCmd = "
USE master

IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME = @dbName)
BEGIN
   ALTER DATABASE [" & dbName.Replace("]", "]]") & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE
   ALTER DATABASE [" & dbName.Replace("]", "]]") & "] SET MULTI_USER
   EXEC sp_detach_db @dbName, 'true'
   SELECT 1
END
ELSE
SELECT 0"

        Try
            Dim exist As Integer
            Using Conn As New SqlConnection(connString)
                Conn.Open()
                Using Cmd As New SqlCommand(bdCmd, Conn)
                    Cmd.Parameters.AddWithValue("@dbName", dbName)
                    exist = CInt(Cmd.ExecuteScalar())
                End Using
                Conn.Close()
            End Using

            If exist = 1 Then
                SQLCmdDetach = True
            Else
                SQLCmdDetach = False
            End If

            ' The name leaves listAttachedDB after any completed call, found or not, so
            ' FormClosing does not drop it later.
            If listAttachedDB.Contains(dbName) Then
                listAttachedDB.Remove(dbName)
            End If
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            SQLCmdDetach = False
        End Try

        Return SQLCmdDetach
    End Function
    ''' <summary>
    ''' Wraps _7z7z so an exception escaping it is logged and shown and the result is False.
    ''' </summary>
    Public Function AddTo7z(strZipname As String, strFiles As String) As Boolean
        Try
            AddTo7z = _7z7z(strZipname, strFiles)
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            AddTo7z = False
        End Try
        Return AddTo7z
    End Function
    ''' <summary>
    ''' Runs z7za.exe to add strFiles to a zip archive, collecting standard output in mStr7zMsg,
    ''' standard error in mStr7zMsgError and the exit code in mExitCode.
    ''' </summary>
    Public Function _7z7z(strZipname As String, strFiles As String) As Boolean
        Dim objProceso As Process
        Dim strArguments As String
        Dim lineaFromProcess As String

        Try
            objProceso = New Process
            mStr7zMsg = String.Empty
            mStr7zMsgError = String.Empty
            ' a adds to the archive, -tzip sets zip format and -bb3 asks for the most detailed
            ' log; both paths are quoted so they may contain spaces.
            strArguments = "a -tzip -mmt30 -bb3 """ & strZipname & """ """ & strFiles & """"

            objProceso.StartInfo.Arguments = strArguments
            objProceso.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            objProceso.StartInfo.RedirectStandardOutput = True
            objProceso.StartInfo.RedirectStandardError = True
            objProceso.StartInfo.RedirectStandardInput = True
            objProceso.StartInfo.UseShellExecute = False
            objProceso.StartInfo.FileName = mPathRootBin & "z7za.exe"
            ' Works from tmpBD, the folder holding the extracted databases.
            objProceso.StartInfo.WorkingDirectory = mPathRootBin & "tmpBD"
            objProceso.StartInfo.Verb = "runas"
            objProceso.StartInfo.CreateNoWindow = True

            objProceso.Start()
            Dim inputWriter As StreamWriter = objProceso.StandardInput
            Dim outputReader As StreamReader = objProceso.StandardOutput
            Dim errorReader As StreamReader = objProceso.StandardError

            ' ReadLine blocks until the process writes or closes its output, so this loop lasts
            ' until the archiver is done writing.
            While Not outputReader.EndOfStream
                lineaFromProcess = outputReader.ReadLine()
                mStr7zMsg = mStr7zMsg + lineaFromProcess & vbCrLf
            End While

            While Not errorReader.EndOfStream
                lineaFromProcess = errorReader.ReadLine()
                mStr7zMsgError = mStr7zMsgError + lineaFromProcess & vbCrLf
            End While

            inputWriter.Close()
            objProceso.WaitForExit()
            mExitCode = objProceso.ExitCode
            objProceso.Close()

            'Resultado segun codigo de salida.
            If mExitCode = 0 Then
                _7z7z = True
            ElseIf mExitCode = 1 Then
                _7z7z = True
            Else
                _7z7z = False
            End If

        Catch ex As Exception
            WriteErrLog("Error Zip: " & ex.Message)
            MsgBox("Error Zip: " & ex.Message)
            _7z7z = False
        End Try

    End Function
    ''' <summary>
    ''' Wraps _7zUn7z so an exception escaping it is logged and shown and the result is False.
    ''' </summary>
    Public Function Extract7z(strZipname As String, strTargetDir As String) As Boolean
        Try
            Extract7z = _7zUn7z(strZipname, strTargetDir)
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            Extract7z = False
        End Try
        Return Extract7z
    End Function
    ''' <summary>
    ''' Runs z7za.exe to extract an archive into strDest, with the same output capture and exit-code
    ''' rule as _7z7z.
    ''' </summary>
    Public Function _7zUn7z(strFile As String, strDest As String) As Boolean
        Dim objProceso As Process
        Dim strArguments As String
        Dim lineaFromProcess As String

        Try
            objProceso = New Process
            mStr7zMsg = String.Empty
            mStr7zMsgError = String.Empty
            ' -y answers yes to every prompt, so existing files are overwritten without waiting
            ' for input; x extracts with full paths, -r recurses, and -o takes the destination
            ' with no space after the switch.
            strArguments = "-y -bb3 x -r """ & strFile & """ -o""" & strDest & """"

            objProceso.StartInfo.Arguments = strArguments
            objProceso.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            objProceso.StartInfo.RedirectStandardOutput = True
            objProceso.StartInfo.RedirectStandardError = True
            objProceso.StartInfo.RedirectStandardInput = True
            objProceso.StartInfo.UseShellExecute = False
            objProceso.StartInfo.FileName = mPathRootBin & "z7za.exe"
            objProceso.StartInfo.WorkingDirectory = mPathRootBin
            objProceso.StartInfo.Verb = "runas"
            objProceso.StartInfo.CreateNoWindow = True

            objProceso.Start()
            Dim inputWriter As StreamWriter = objProceso.StandardInput
            Dim outputReader As StreamReader = objProceso.StandardOutput
            Dim errorReader As StreamReader = objProceso.StandardError

            While Not outputReader.EndOfStream
                lineaFromProcess = outputReader.ReadLine()
                mStr7zMsg = mStr7zMsg + lineaFromProcess & vbCrLf
            End While

            While Not errorReader.EndOfStream
                lineaFromProcess = errorReader.ReadLine()
                mStr7zMsgError = mStr7zMsgError + lineaFromProcess & vbCrLf
            End While

            inputWriter.Close()
            objProceso.WaitForExit()
            mExitCode = objProceso.ExitCode
            objProceso.Close()

            'Resultado segun codigo de salida.
            _7zUn7z = (mExitCode = 0 Or mExitCode = 1)

        Catch ex As Exception
            WriteErrLog("Error Zip: " & ex.Message)
            MsgBox("Error Zip: " & ex.Message)
            _7zUn7z = False
        End Try

    End Function
    ''' <summary>
    ''' Writes each embedded resource as a file in the working directory unless one exists, then
    ''' copies it to mPathRootBin. Every underscore in a key becomes a dot, so a key z7za_exe would
    ''' be written as z7za.exe. Every resource must be a byte array: another type throws in the cast
    ''' and the outer empty Catch stops the loop.
    ''' </summary>
    Public Sub GetResources()
        Try
            mlstResourceFiles.Clear()
            Dim DictItm As DictionaryEntry
            Dim strFileName As String

            For Each DictItm In My.Resources.ResourceManager.GetResourceSet(Globalization.CultureInfo.CurrentCulture, True, True)
                strFileName = DictItm.Key.ToString.Replace("_", ".")

                If Not File.Exists(CurDir() & "\" & strFileName) Then
                    File.WriteAllBytes(CurDir() & "\" & strFileName, CType(DictItm.Value, Byte()))
                    ' mlstResourceFiles lists only files written during this call.
                    mlstResourceFiles.Add(CurDir() & "\" & strFileName)
                End If

                ' mPathRootBin is the working directory plus a backslash, so this target is
                ' normally the file just checked and the copy runs only if the working directory
                ' changed; copy errors are ignored per file.
                Try
                    If Not File.Exists(mPathRootBin & strFileName) Then
                        File.Copy(CurDir() & "\" & strFileName, mPathRootBin & strFileName, False)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Saves the server name to the settings file, then lets the user pick a BK*.zip and starts
    ''' loading it; clicks while either worker runs do nothing.
    ''' </summary>
    Private Sub BtnOpenOrder_Click(sender As Object, e As EventArgs) Handles BtnOpenOrder.Click
        strServerName = TxbSQLSvr.Text.Trim
        WriteDatFile()
        If BGWGrabar.IsBusy Or BGWLeer.IsBusy Then
        Else
            ' Unchecked on each open so the BdPdv option never carries over to a new load.
            ChkPdv.Checked = False
            Dim tmpYear As String = Date.Now.ToString("yyyy")

            Dim openFile As New OpenFileDialog()
            ' Opens in <backup root>yyyy for the current year, so the root must end with a
            ' separator.
            openFile.InitialDirectory = mStrSierraBDBakPath & tmpYear
            openFile.FileName = ""
            openFile.Filter = "BK files |BK*.zip|all files (*.*)|*.*"
            If openFile.ShowDialog() = DialogResult.OK Then
                ' The wait cursor is set only when a load starts, because only its end resets it.
                Me.UseWaitCursor = True
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                strBKFilePath = openFile.FileName
                LeerVenta()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs on a pool thread; CargaVenta reports through BGWLeer and signals success through
    ''' bolProc.
    ''' </summary>
    Private Sub BGWLeer_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BGWLeer.DoWork
        Me.CargaVenta(strBKFilePath)
    End Sub
    Private Sub BGWLeer_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BGWLeer.ProgressChanged
        ' Pb1.Maximum is 100, so intBar must stay between 0 and 100.
        Pb1.Value = intBar
        LblMsg.Text = strMsg
    End Sub
    ''' <summary>
    ''' Back on the UI thread: shows the outcome, enables BtnMod only after success, then rebinds
    ''' the grid and refreshes the range fields.
    ''' </summary>
    Private Sub BGWLeer_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BGWLeer.RunWorkerCompleted
        If bolProc Then
            intBar = 100
            LblMsg.Text = "Proceso terminado."
            Pb1.Value = 100
            BtnSave.Enabled = False
            ChkPdv.Enabled = False
            BtnMod.Enabled = True
            LblFecVta.Text = "Fecha de la Venta: " & mDtFecVta.ToString("yyyy/MM/dd")
        Else
            intBar = 0
            LblMsg.Text = "Error en proceso."
            Pb1.Value = 0
        End If
        ' PrepLists runs before the grid is formatted because FormatoDgvOrder1 hides every column
        ' missing from listVisible; with empty lists every column would be hidden.
        PrepLists()

        ' The first format call sets grid-wide options on an empty grid; the one after binding
        ' reaches the generated columns.
        DGVOrders.DataSource = Nothing
        FormatoDgvOrder1(DGVOrders, Color.GreenYellow)
        DGVOrders.DataSource = PdvCta
        FormatoDgvOrder1(DGVOrders, Color.GreenYellow)

        ' Assigning TxbInicial raises TextChanged, which disables BtnSave and ChkPdv.
        TxbInicial.Text = CStr(intMin)
        TxbFinal.Text = CStr(intMax)
        TxbTotalFol.Text = CStr(intTotFol)

        ' Clears the wait cursor set in BtnOpenOrder_Click.
        Me.UseWaitCursor = False
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub
    Private Sub TxbInicial_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TxbInicial.KeyPress
        ' Typed non-digits are dropped while control keys such as Backspace still pass.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub
    Private Sub TxbInicial_KeyDown(sender As Object, e As KeyEventArgs) Handles TxbInicial.KeyDown
        ' Enter applies the new start folio at once instead of waiting for focus to leave.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True ' evita el "pitido" del sistema
            ProcesarRango()
        End If
    End Sub
    Private Sub TxbInicial_Leave(sender As Object, e As EventArgs) Handles TxbInicial.Leave
        ' Leaving the box also applies the start folio, so Enter is not required.
        ProcesarRango()
    End Sub
    ''' <summary>
    ''' Catches pasted text that KeyPress never sees; setting Text inside the handler raises it once
    ''' more, now clean. Every edit, including ones made by code, disables BtnSave and ChkPdv, so
    ''' BtnMod must be pressed again before saving.
    ''' </summary>
    Private Sub TxbInicial_TextChanged(sender As Object, e As EventArgs) Handles TxbInicial.TextChanged
        Dim txb As TextBox = CType(sender, TextBox)

        If Not System.Text.RegularExpressions.Regex.IsMatch(txb.Text, "^\d*$") Then
            ' Eliminar caracteres no numéricos
            txb.Text = System.Text.RegularExpressions.Regex.Replace(txb.Text, "[^\d]", "")
            txb.SelectionStart = txb.Text.Length ' mantener cursor al final
        End If
        BtnSave.Enabled = False
        ChkPdv.Enabled = False

    End Sub
    ''' <summary>
    ''' Save pipeline on a pool thread: each step runs only when the previous one succeeded, and
    ''' only reaching the zip step sets bolProc.
    ''' </summary>
    Private Sub BGWGrabar_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BGWGrabar.DoWork
        Try
            ' Writes the in-memory folios to the attached database in one transaction.
            If Me.ModificaRegistros(strDbNameNew) Then
                intBar = 0
                strMsg = "Leyendo informacion de nuevo."
                BGWGrabar.ReportProgress(100)
                ' Re-reading refreshes PdvCta and the sale date from the server, so the grid shows
                ' what was stored.
                If ReadSQLDb(strDbNameNew) Then
                    CalcTotales()
                    intBar = 10
                    strMsg = "Separando BD."
                    BGWGrabar.ReportProgress(100)

                    ' Detaching leaves the MDF and LDF under tmpBD\<strDbNameNew> ready to zip;
                    ' from here on the database is no longer attached.
                    If Me.SQLCmdDetach(strDbNameNew) Then
                        ' Respaldar archivo original.
                        intBar = 20
                        strMsg = "Respaldando archivo original."
                        BGWGrabar.ReportProgress(100)

                        ' CreateDirectory does nothing when the folder already exists.
                        Directory.CreateDirectory(strFolderBK)
                        Try
                            ' Si el archivo existe
                            If File.Exists(strNewZipName) Then
                                ' Mueve el original a la carpeta de respaldo
                                If File.Exists(strFileNameBk) Then
                                    ' A backup with the plain name exists already, so the
                                    ' timestamped name keeps both.
                                    File.Move(strNewZipName, strFileNameBk_T)
                                Else
                                    File.Move(strNewZipName, strFileNameBk)
                                End If
                            End If
                        Catch ex As Exception
                            intBar = 5
                            strMsg = "Error al respaldar archivo original."
                            BGWGrabar.ReportProgress(100)

                            MsgBox("Error al respaldar archivo original." & vbCrLf & vbCrLf & ex.Message)
                            ' Returns with bolProc False, so the completion handler reports an
                            ' error and no new zip is written.
                            Exit Sub
                        End Try

                        ' grabando archivos dentro del comprimido
                        intBar = 96
                        strMsg = "Creando archivos."
                        BGWGrabar.ReportProgress(100)

                        ' Zips everything under the extracted folder to strNewZipName, whose
                        ' earlier file was moved aside above.
                        If AddTo7z(strNewZipName, mPathRootBin & "tmpBD\" & strDbNameNew & "\*") Then

                            If ChkPdv.Checked Then
                                'guardar folio en BD de pdv
                                'checar que se pueda modificar la bdPdv
                                intBar = 100
                                strMsg = "Modificando folio BdPdv"
                                BGWGrabar.ReportProgress(100)
                                ' BdPdv is changed only when it exists and has no charged sales;
                                ' otherwise strMsg keeps a warning for the completion handler.
                                If CheckDatabaseExists("BdPdv") Then
                                    If CheckBdPdvCurrentSales() Then
                                        ' strMsg is cleared after each passed step, so the warning
                                        ' that follows names only the step that failed.
                                        strMsg = String.Empty
                                        If SaveFolToBDPdv(intFolioPdv) Then
                                            strMsg = String.Empty
                                        End If
                                    End If
                                Else
                                    strMsg = "BdPdv no existe o no se puede accesar en el servidor."
                                End If
                            End If
                            ' The save counts as done once the zip is written, whatever the
                            ' outcome of the BdPdv step.
                            bolProc = True
                        End If

                    Else
                        MsgBox("No se puede separar " & strDbNameNew)
                        WriteErrLog("No se puede separar " & strDbNameNew)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Sub
    Private Sub BGWGrabar_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BGWGrabar.ProgressChanged
        ' Runs on the UI thread with the values the worker last stored.
        Pb1.Value = intBar
        LblMsg.Text = strMsg
    End Sub
    ''' <summary>
    ''' Shows the outcome, rebinds the grid and refreshes the range fields from the totals
    ''' recomputed in the worker.
    ''' </summary>
    Private Sub BGWGrabar_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BGWGrabar.RunWorkerCompleted
        If bolProc Then
            intBar = 100
            LblMsg.Text = "Proceso terminado."
            Pb1.Value = 100
            BtnSave.Enabled = False
            ChkPdv.Enabled = False
        Else
            intBar = 0
            LblMsg.Text = "Error en proceso."
            Pb1.Value = 0
        End If

        DGVOrders.DataSource = Nothing
        FormatoDgvOrder1(DGVOrders, Color.GreenYellow)
        DGVOrders.DataSource = PdvCta
        FormatoDgvOrder1(DGVOrders, Color.GreenYellow)

        ' Shows the sale date as re-read by the worker.
        LblFecVta.Text = "Fecha de la Venta: " & mDtFecVta.ToString("yyyy/MM/dd")

        TxbInicial.Text = CStr(intMin)
        TxbFinal.Text = CStr(intMax)
        TxbTotalFol.Text = CStr(intTotFol)

        ' strMsg holds whatever the worker left there last, and any text other than blank is shown
        ' as a warning.
        If Not String.IsNullOrWhiteSpace(strMsg) Then
            MessageBox.Show(strMsg, "Advertencia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub
    ''' <summary>
    ''' Renumbers folios in memory from the start folio in TxbInicial, wrapping after 999999, and
    ''' shows the last folio; the server is untouched until ModificaRegistros.
    ''' </summary>
    Private Sub ProcesarRango()
        If String.IsNullOrWhiteSpace(TxbInicial.Text) Then
            TxbFinal.Clear()
            Exit Sub
        End If

        ' Si no hay datos cargados, salir sin mostrar alerta innecesaria
        If PdvCta Is Nothing OrElse PdvCta.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim folioInicio As Integer
        If Not Integer.TryParse(TxbInicial.Text, folioInicio) Then
            MessageBox.Show("Folio inicial inválido.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Validar rango explícito 1 - 999999
        If folioInicio < 1 OrElse folioInicio > 999999 Then
            MessageBox.Show("El folio inicial debe estar entre 1 y 999999.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Obtener total de folios si es necesario
        If intTotFol <= 0 Then
            Dim objSumFol As Object = PdvCta.Compute("COUNT(PdvCta_Fol)", "PdvCta_Fol <> 0")
            intTotFol = If(IsDBNull(objSumFol), 0, CInt(objSumFol))

            If intTotFol <= 0 Then
                MessageBox.Show("No hay folios válidos para procesar.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        End If

        ' Verificar si el total de folios a procesar excede el máximo de 6 dígitos
        If intTotFol > 999999 Then
            MessageBox.Show("Hay más folios que el máximo de 6 dígitos permite (999999).", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Folio final circular
        Dim folioFinal As Integer = ((folioInicio - 1 + intTotFol - 1) Mod 999999) + 1
        TxbFinal.Text = folioFinal.ToString()

        intFolioPdv = folioFinal

        Dim contador As Integer = 0
        ' Rows keep the order read in ReadSQLDb, ascending by folio, and only rows with a positive
        ' folio are renumbered, so their relative order holds and rows with 0 keep it.
        For Each drow As DataRow In PdvCta.Rows
            Dim folioActual As Integer = If(IsDBNull(drow.Item("PdvCta_Fol")), 0, CInt(drow.Item("PdvCta_Fol")))
            If folioActual > 0 Then
                Dim nuevoFolio As Integer = ((folioInicio - 1 + contador) Mod 999999) + 1
                drow.Item("PdvCta_Fol") = nuevoFolio
                ' The text form is six digits with leading zeros, e.g. 42 becomes 000042.
                drow.Item("PdvCta_FolTxt") = nuevoFolio.ToString("000000")
                contador += 1
            End If
        Next

        ' Save stays off after renumbering; BtnMod has to be pressed to turn it on.
        BtnSave.Enabled = False
        BtnCancel.Enabled = True
    End Sub
    ''' <summary>
    ''' Drops each database attached this session and deletes tmpBD; errors are ignored and do not
    ''' cancel the close.
    ''' </summary>
    Private Sub FrmSetPdv_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Me.UseWaitCursor = True
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        LblMsg.Text = "Separando BDs."

        Try
            'Elimina bases de datos del servidor.
            For Each itm As String In listAttachedDB
                SQLCmdDrop(itm)
            Next

            'Elimina Carpeta temporal.
            Directory.Delete(mPathRootBin & "tmpBD\", True)
        Catch ex As Exception
        End Try

        Me.UseWaitCursor = False
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub
    ''' <summary>
    ''' Builds the backup, database and zip names for the save, then starts BGWGrabar; nothing
    ''' happens while either worker runs.
    ''' </summary>
    Public Sub GrabarVenta()
        If BGWGrabar.IsBusy Or BGWLeer.IsBusy Then
            Exit Sub
        End If

        strFolderBK = System.IO.Path.GetDirectoryName(strBKFilePath)
        strNameBk = System.IO.Path.GetFileName(strBKFilePath)
        strFolderBK += "\Original_SetPdv"
        Dim cadenaFechaHora = DateTime.Now.ToString("yyyyMMdd_HHmmss")
        ' Example: for <folder>\BKyyyyMMdd.zip, strFileNameBk is
        ' <folder>\Original_SetPdv\BKyyyyMMdd.zip and strFileNameBk_T puts _yyyyMMdd_HHmmss of the
        ' current time before .zip.
        strFileNameBk = strFolderBK & "\" & System.IO.Path.GetFileNameWithoutExtension(strBKFilePath) & System.IO.Path.GetExtension(strBKFilePath)
        strFileNameBk_T = strFolderBK & "\" & System.IO.Path.GetFileNameWithoutExtension(strBKFilePath) & "_" & cadenaFechaHora & System.IO.Path.GetExtension(strBKFilePath)

        ' Built from the sale date read from PdvPrm, not from the opened file name, so it matches
        ' the attached database only when both dates agree.
        strDbNameNew = "BDPdv" & mDtFecVta.ToString("yyyyMMdd")
        Dim tmpYear = mDtFecVta.ToString("yyyy")

        ' The new zip goes to <backup root><sale year>\BKyyyyMMdd.zip, which can be a different
        ' path from the file that was opened.
        strNewZipName = mStrSierraBDBakPath & tmpYear & "\BK" & mDtFecVta.ToString("yyyyMMdd") & ".zip"

        Pb1.Value = 0
        Pb1.Maximum = 100
        LblMsg.Text = ""
        bolProc = False

        ' Iniciar la operación asíncrona solo si BGWGrabar no está en ejecución
        If Not BGWGrabar.IsBusy Then
            ' Both flags have to be set before RunWorkerAsync for ReportProgress in the worker to
            ' work.
            BGWGrabar.WorkerReportsProgress = True
            BGWGrabar.WorkerSupportsCancellation = True
            BGWGrabar.RunWorkerAsync()
        Else
            MsgBox("Proceso ya se esta ejecutando.")
        End If
    End Sub
    ''' <summary>
    ''' Renames the data and log files in &lt;pathFiles&gt;\BdPdv from dbName to dbNewName, skipping
    ''' each whose target already exists; RenameFile takes only the new file name, which is why
    ''' those names carry no folder.
    ''' </summary>
    Public Function RenameDBFiles(dbName As String, dbNewName As String, pathFiles As String)
        Dim resultado As Boolean = False
        Dim strOldFileNameDataMDF As String
        Dim strOldFileNameLogLDF As String
        Dim strNewFileNameDataMDF As String
        Dim strNewFileNameLogLDF As String

        strOldFileNameDataMDF = pathFiles & "\BdPdv\" & dbName & "_Data.MDF"
        strOldFileNameLogLDF = pathFiles & "\BdPdv\" & dbName & "_Log.LDF"
        strNewFileNameDataMDF = dbNewName & "_Data.MDF"
        strNewFileNameLogLDF = dbNewName & "_Log.LDF"

        Dim strNewFileNameDataMDFtmp = pathFiles & "\BdPdv\" & dbNewName & "_Data.MDF"
        Dim strNewFileNameLogLDFtmp = pathFiles & "\BdPdv\" & dbNewName & "_Log.LDF"

        Try
            'Renombrar
            If Not File.Exists(strNewFileNameDataMDFtmp) Then
                My.Computer.FileSystem.RenameFile(strOldFileNameDataMDF, strNewFileNameDataMDF)
            End If
            If Not File.Exists(strNewFileNameLogLDFtmp) Then
                My.Computer.FileSystem.RenameFile(strOldFileNameLogLDF, strNewFileNameLogLDF)
            End If
            ' True also when both renames were skipped.
            resultado = True
        Catch ex As Exception
            WriteErrLog(strMsg & " - " & ex.Message)
            MsgBox(strMsg & vbCrLf & vbCrLf & ex.Message)
            resultado = False
        End Try

        Return resultado
    End Function
    ''' <summary>
    ''' Writes each row's positive folio and its text form back to PdvCta in strDb, matching rows by
    ''' PdvCta_Con, inside one transaction.
    ''' </summary>
    Public Function ModificaRegistros(strDb As String) As Boolean
        ' ---- Validaciones previas -----------------------------------------
        Dim bolResultado As Boolean = False

        If PdvCta Is Nothing OrElse PdvCta.Rows.Count = 0 Then
            MessageBox.Show("No hay datos para guardar.",
                        "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        Dim connString As String =
        "Server=" & mStrSQLPdvSvr & ";" &
        "uid=" & mStrSQLPdvUsr & ";" &
        "pwd=" & mStrSQLPdvPas & ";" &
        "database=" & strDb

        ' ---- Transacción para agrupar todos los UPDATE --------------------
        Using connection As New SqlConnection(connString)
            ' Open sits outside the Try, so a connection failure reaches BGWGrabar_DoWork's Catch
            ' rather than returning False.
            connection.Open()
            Dim trn As SqlTransaction = connection.BeginTransaction()

            Try
                Dim sql As String =
                "
UPDATE PdvCta
SET    PdvCta_Fol    = @Folio,
       PdvCta_FolTxt = @FolioTxt
WHERE  PdvCta_Con    = @Ptr;
"

                ' One command with typed parameters serves every row; only the values change per
                ' iteration.
                Using cmd As New SqlCommand(sql, connection, trn)
                    cmd.Parameters.Add("@Folio", SqlDbType.Int)
                    ' Char(6) fits the zero-padded six-digit text ProcesarRango writes.
                    cmd.Parameters.Add("@FolioTxt", SqlDbType.Char, 6)
                    cmd.Parameters.Add("@Ptr", SqlDbType.Int)

                    For Each drow As DataRow In PdvCta.Rows
                        Dim folio As Integer = If(IsDBNull(drow.Item("PdvCta_Fol")), 0, CInt(drow.Item("PdvCta_Fol")))
                        ' Rows with a null or 0 folio are left alone, matching ProcesarRango,
                        ' which does not renumber them.
                        If folio > 0 Then
                            Dim ptr As Integer = CInt(drow.Item("PdvCta_Con"))

                            cmd.Parameters("@Folio").Value = folio
                            cmd.Parameters("@FolioTxt").Value = CStr(drow.Item("PdvCta_FolTxt"))
                            cmd.Parameters("@Ptr").Value = ptr

                            cmd.ExecuteNonQuery()
                        End If
                    Next
                End Using

                trn.Commit()
                bolResultado = True

            Catch ex As Exception
                ' Any failing row rolls back every update, so the database keeps either all new
                ' folios or none.
                trn.Rollback()
                bolResultado = False
            End Try
        End Using

        Return bolResultado
    End Function

    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        ' Save becomes clickable only through BtnMod, after the range was last edited.
        GrabarVenta()

    End Sub
    ''' <summary>
    ''' Checks BdPdv.PdvCta before its folio is changed: status 0 means no rows, 1 rows but none
    ''' with a positive folio, 2 at least one positive folio. Only status 2 returns False, and
    ''' strMsg explains the outcome in every case.
    ''' </summary>
    Public Function CheckBdPdvCurrentSales() As Boolean
        Dim bolResult As Boolean = False

        Dim iStatus As Integer = 0
        Dim iLastFolio As Integer = 0

        Try

            Dim connectionString As String = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";database=BdPdv"
            Using conexion As New SqlConnection(connectionString)
                conexion.Open()

                Dim query As String = "
                SELECT
                    CASE
                        WHEN NOT EXISTS (SELECT 1 FROM PdvCta) THEN 0
                        WHEN EXISTS (SELECT 1 FROM PdvCta WHERE PdvCta_Fol > 0) THEN 2
                        ELSE 1
                    END AS Status,
                    MAX(PdvCta_Fol) AS LastFolio
                FROM PdvCta;
            "
                strMsg = "No hay cuentas registradas."
                Using cmd As New SqlCommand(query, conexion)
                    Using lector As SqlDataReader = cmd.ExecuteReader()
                        If lector.Read() Then
                            iStatus = CInt(lector("Status"))
                            iLastFolio = If(IsDBNull(lector("LastFolio")), 0, CInt(lector("LastFolio")))
                            Select Case iStatus
                                Case 0
                                    strMsg = "No hay cuentas registradas."
                                    bolResult = True
                                Case 1
                                    strMsg = "Ya Existen cuentas en la venta del dia de hoy, pero ninguna está cobrada."
                                    bolResult = True
                                Case 2
                                    ' Example: charged folios up to 120 give status 2 and a
                                    ' message naming 120, and the method returns False.
                                    strMsg = "Ya existen cuentas cobradas en la venta del dia de hoy. Ultimo folio: " & iLastFolio & "." & vbCrLf & vbCrLf & "No se modifico folio en BdPdv."
                                    bolResult = False
                            End Select
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            ' Errors go into strMsg instead of a dialog, so the save completion handler shows
            ' them.
            bolResult = False
            strMsg = "Error al leer BdPdv - " & ex.Message
        End Try

        Return bolResult
    End Function
    ''' <summary>
    ''' Stores intFolio in BdPdv's PdvFol table; errors are returned in strMsg, not shown.
    ''' </summary>
    Public Function SaveFolToBDPdv(intFolio As Integer) As Boolean
        Dim bolResult As Boolean = False
        Dim bdCmd As String = ""

        Try

            Dim connString As String
            connString = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";database=BdPdv"

            Using Conn As New SqlConnection(connString)
                Conn.Open()

                ' With no WHERE clause, every PdvFol row receives the new PdvFol_FolSat value.
                bdCmd = "UPDATE PdvFol SET PdvFol_FolSat = @PdvFol_FolSat"

                Using Cmd As New SqlCommand(bdCmd, Conn)
                    Cmd.Parameters.AddWithValue("@PdvFol_FolSat", intFolio)
                    Cmd.ExecuteNonQuery()
                End Using

                Conn.Close()
            End Using

            bolResult = True

        Catch ex As Exception
            strMsg = "Error grabando folio en BdPdv - " & ex.Message
            bolResult = False
        End Try

        Return bolResult
    End Function
    ''' <summary>
    ''' Looks the name up in master.dbo.sysdatabases. The connection itself targets BdPdv, so when
    ''' BdPdv is missing or unreachable Open fails, the empty Catch swallows it and the result is
    ''' False.
    ''' </summary>
    Public Function CheckDatabaseExists(database As String) As Boolean
        Dim connectionString As String = "Server=" & mStrSQLPdvSvr & ";uid=" & mStrSQLPdvUsr & ";pwd=" & mStrSQLPdvPas & ";database=BdPdv"
        Dim query As String = "select * from master.dbo.sysdatabases where name=@name"
        Dim exists As Boolean = False

        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Using command As New SqlCommand(query, connection)
                    command.Parameters.AddWithValue("@name", database)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        exists = reader.HasRows
                    End Using
                End Using
            End Using
        Catch ex As Exception
        End Try

        Return exists
    End Function
    ''' <summary>
    ''' Sets grid-wide read-only and layout options, fixed widths and formats for known PdvCta
    ''' columns, then visibility, N2 format and alignment from the lists, and finally friendlier
    ''' headers.
    ''' </summary>
    Public Sub FormatoDgvOrder1(ByVal dgv1 As DataGridView, ByVal colColor As Color)
        Try
            dgv1.ReadOnly = True
            dgv1.AllowUserToAddRows = False
            dgv1.AllowUserToDeleteRows = False
            dgv1.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            dgv1.AllowUserToResizeColumns = True
            dgv1.AllowUserToResizeRows = False
            dgv1.AdvancedCellBorderStyle.Left = DataGridViewAdvancedCellBorderStyle.Single
            dgv1.AdvancedCellBorderStyle.Right = DataGridViewAdvancedCellBorderStyle.Single
            dgv1.AdvancedCellBorderStyle.Bottom = DataGridViewAdvancedCellBorderStyle.None
            dgv1.AdvancedCellBorderStyle.Top = DataGridViewAdvancedCellBorderStyle.None
            dgv1.RowTemplate.ReadOnly = True
            dgv1.RowTemplate.Height = 18
            dgv1.RowTemplate.Resizable = DataGridViewTriState.[False]
            dgv1.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            dgv1.ColumnHeadersHeight = 18
            dgv1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            dgv1.ColumnHeadersVisible = True
            dgv1.RowHeadersVisible = False

            Dim dtg2 As DataGridViewCellStyle = New DataGridViewCellStyle()
            dtg2.BackColor = colColor
            ' Alternate rows take colColor as background.
            dgv1.AlternatingRowsDefaultCellStyle = dtg2
            dgv1.AllowUserToDeleteRows = False

            ' Each column setting is guarded by Contains, so on an unbound grid only the grid-wide
            ' options take effect.
            If dgv1.Columns.Contains("PdvCta_Con") Then dgv1.Columns("PdvCta_Con").Width = 45
            If dgv1.Columns.Contains("PdvCta_Hor") Then dgv1.Columns("PdvCta_Hor").Width = 45
            If dgv1.Columns.Contains("PdvCta_Fec") Then dgv1.Columns("PdvCta_Fec").Width = 125
            If dgv1.Columns.Contains("PdvCta_Pos") Then dgv1.Columns("PdvCta_Pos").Width = 26
            If dgv1.Columns.Contains("PdvCta_Cta") Then dgv1.Columns("PdvCta_Cta").Width = 48
            If dgv1.Columns.Contains("PdvCta_Per") Then dgv1.Columns("PdvCta_Per").Width = 30
            If dgv1.Columns.Contains("PdvCta_Not") Then dgv1.Columns("PdvCta_Not").Width = 24
            If dgv1.Columns.Contains("PdvCta_Abr") Then dgv1.Columns("PdvCta_Abr").Width = 36
            If dgv1.Columns.Contains("PdvCta_Cla") Then dgv1.Columns("PdvCta_Cla").Width = 24
            If dgv1.Columns.Contains("PdvCta_Cli") Then dgv1.Columns("PdvCta_Cli").Width = 95
            If dgv1.Columns.Contains("PdvCta_Sub") Then dgv1.Columns("PdvCta_Sub").Width = 95
            If dgv1.Columns.Contains("PdvCta_Iva") Then dgv1.Columns("PdvCta_Iva").Width = 95
            If dgv1.Columns.Contains("PdvCta_Cre") Then dgv1.Columns("PdvCta_Cre").Width = 95
            If dgv1.Columns.Contains("PdvCta_Cam") Then dgv1.Columns("PdvCta_Cam").Width = 95
            If dgv1.Columns.Contains("PdvCta_Caj") Then dgv1.Columns("PdvCta_Caj").Width = 35
            If dgv1.Columns.Contains("PdvCta_Fol") Then dgv1.Columns("PdvCta_Fol").Width = 60
            If dgv1.Columns.Contains("PdvCta_Loc") Then dgv1.Columns("PdvCta_Loc").Width = 24
            If dgv1.Columns.Contains("PdvCta_Hrc") Then dgv1.Columns("PdvCta_Hrc").Width = 45
            If dgv1.Columns.Contains("PdvCta_Sta") Then dgv1.Columns("PdvCta_Sta").Width = 24
            If dgv1.Columns.Contains("PdvCta_Env") Then dgv1.Columns("PdvCta_Env").Width = 24
            If dgv1.Columns.Contains("PdvCta_NomCta") Then dgv1.Columns("PdvCta_NomCta").Width = 252
            If dgv1.Columns.Contains("PdvCta_NumImp") Then dgv1.Columns("PdvCta_NumImp").Width = 24
            If dgv1.Columns.Contains("PdvCta_TipVxt") Then dgv1.Columns("PdvCta_TipVxt").Width = 24
            If dgv1.Columns.Contains("PdvCta_StaAbi") Then dgv1.Columns("PdvCta_StaAbi").Width = 24
            If dgv1.Columns.Contains("PdvCta_Pro") Then dgv1.Columns("PdvCta_Pro").Width = 95
            If dgv1.Columns.Contains("PdvCta_91") Then dgv1.Columns("PdvCta_91").Width = 95
            If dgv1.Columns.Contains("PdvCta_92") Then dgv1.Columns("PdvCta_92").Width = 95
            If dgv1.Columns.Contains("PdvCta_93") Then dgv1.Columns("PdvCta_93").Width = 95
            If dgv1.Columns.Contains("PdvCta_94") Then dgv1.Columns("PdvCta_94").Width = 95
            If dgv1.Columns.Contains("PdvCta_95") Then dgv1.Columns("PdvCta_95").Width = 95
            If dgv1.Columns.Contains("PdvCta_96") Then dgv1.Columns("PdvCta_96").Width = 95
            If dgv1.Columns.Contains("PdvCta_97") Then dgv1.Columns("PdvCta_97").Width = 95
            If dgv1.Columns.Contains("PdvCta_98") Then dgv1.Columns("PdvCta_98").Width = 95
            If dgv1.Columns.Contains("PdvCta_99") Then dgv1.Columns("PdvCta_99").Width = 95
            If dgv1.Columns.Contains("PdvCta_FolTxt") Then dgv1.Columns("PdvCta_FolTxt").Width = 60
            If dgv1.Columns.Contains("PdvCta_Dia") Then dgv1.Columns("PdvCta_Dia").Width = 24
            If dgv1.Columns.Contains("PdvCta_Tip") Then dgv1.Columns("PdvCta_Tip").Width = 24
            If dgv1.Columns.Contains("PdvCta_Hom") Then dgv1.Columns("PdvCta_Hom").Width = 30
            If dgv1.Columns.Contains("PdvCta_Fwd") Then dgv1.Columns("PdvCta_Fwd").Width = 24
            If dgv1.Columns.Contains("PdvCta_Nota") Then dgv1.Columns("PdvCta_Nota").Width = 24
            If dgv1.Columns.Contains("PdvCta_StaEsEfe") Then dgv1.Columns("PdvCta_StaEsEfe").Width = 24
            If dgv1.Columns.Contains("PdvCta_NumPro") Then dgv1.Columns("PdvCta_NumPro").Width = 24
            If dgv1.Columns.Contains("PdvCta_SubCalc") Then dgv1.Columns("PdvCta_SubCalc").Width = 95
            If dgv1.Columns.Contains("PdvCta_IvaCalc") Then dgv1.Columns("PdvCta_IvaCalc").Width = 95
            If dgv1.Columns.Contains("PdvCta_StaWeb") Then dgv1.Columns("PdvCta_StaWeb").Width = 24
            If dgv1.Columns.Contains("PdvCta_FecImp") Then dgv1.Columns("PdvCta_FecImp").Width = 126
            If dgv1.Columns.Contains("SepPdv") Then dgv1.Columns("SepPdv").Width = 12

            If dgv1.Columns.Contains("PdvCta_Fec") Then dgv1.Columns("PdvCta_Fec").DefaultCellStyle.Format = "yyyy/MM/dd HH:mm:ss"
            If dgv1.Columns.Contains("PdvCta_Imp") Then dgv1.Columns("PdvCta_Imp").DefaultCellStyle.Format = "yyyy/MM/dd HH:mm:ss"

            If dgv1.Columns.Contains("PdvCta_FolTxt") Then dgv1.Columns("PdvCta_FolTxt").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_Fol") Then dgv1.Columns("PdvCta_Fol").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_Sub") Then dgv1.Columns("PdvCta_Sub").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_Iva") Then dgv1.Columns("PdvCta_Iva").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_Cre") Then dgv1.Columns("PdvCta_Cre").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_Cam") Then dgv1.Columns("PdvCta_Cam").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_Pro") Then dgv1.Columns("PdvCta_Pro").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_91") Then dgv1.Columns("PdvCta_91").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_92") Then dgv1.Columns("PdvCta_92").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_93") Then dgv1.Columns("PdvCta_93").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_94") Then dgv1.Columns("PdvCta_94").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_95") Then dgv1.Columns("PdvCta_95").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_96") Then dgv1.Columns("PdvCta_96").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_97") Then dgv1.Columns("PdvCta_97").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_98") Then dgv1.Columns("PdvCta_98").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_99") Then dgv1.Columns("PdvCta_99").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_SubCalc") Then dgv1.Columns("PdvCta_SubCalc").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If dgv1.Columns.Contains("PdvCta_IvaCalc") Then dgv1.Columns("PdvCta_IvaCalc").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            If dgv1.Columns.Contains("PdvCta_Sub") Then dgv1.Columns("PdvCta_Sub").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_Iva") Then dgv1.Columns("PdvCta_Iva").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_Cre") Then dgv1.Columns("PdvCta_Cre").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_Cam") Then dgv1.Columns("PdvCta_Cam").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_Pro") Then dgv1.Columns("PdvCta_Pro").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_91") Then dgv1.Columns("PdvCta_91").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_92") Then dgv1.Columns("PdvCta_92").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_93") Then dgv1.Columns("PdvCta_93").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_94") Then dgv1.Columns("PdvCta_94").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_95") Then dgv1.Columns("PdvCta_95").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_96") Then dgv1.Columns("PdvCta_96").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_97") Then dgv1.Columns("PdvCta_97").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_98") Then dgv1.Columns("PdvCta_98").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_99") Then dgv1.Columns("PdvCta_99").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_SubCalc") Then dgv1.Columns("PdvCta_SubCalc").DefaultCellStyle.Format = "N2"
            If dgv1.Columns.Contains("PdvCta_IvaCalc") Then dgv1.Columns("PdvCta_IvaCalc").DefaultCellStyle.Format = "N2"

            ' Matches on HeaderText, which equals the column name on freshly generated columns;
            ' the header renames below must come after this loop, or the renamed columns would
            ' fail the lookups and be hidden.
            For Each Col As DataGridViewColumn In dgv1.Columns
                'Visibles
                If Not ColumnsVisible(Col.HeaderText) Then Col.Visible = False
                'Formato N2
                If ColumnsN2(Col.HeaderText) Then Col.DefaultCellStyle.Format = "N2"
                'Right
                If ColumnsRight(Col.HeaderText) Then Col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Next

            'Stilo col
            If dgv1.Columns.Contains("PdvCta_FolTxt") Then dgv1.Columns("PdvCta_FolTxt").HeaderText = "Folio"
            ' PdvCta_FolTxt and PdvCta_Fol both get the header Folio; only PdvCta_Fol is in
            ' listVisible.
            If dgv1.Columns.Contains("PdvCta_Fol") Then dgv1.Columns("PdvCta_Fol").HeaderText = "Folio"
            If dgv1.Columns.Contains("PdvCta_Cta") Then dgv1.Columns("PdvCta_Cta").HeaderText = "Cuenta"
            If dgv1.Columns.Contains("PdvCta_Hor") Then dgv1.Columns("PdvCta_Hor").HeaderText = "Hora"
            If dgv1.Columns.Contains("PdvCta_Dia") Then dgv1.Columns("PdvCta_Dia").HeaderText = "Dia"
            If dgv1.Columns.Contains("PdvCta_Tot") Then dgv1.Columns("PdvCta_Tot").HeaderText = "Total"
            If dgv1.Columns.Contains("PdvCta_Pos") Then dgv1.Columns("PdvCta_Pos").HeaderText = "Pos"
            If dgv1.Columns.Contains("PdvCta_Caj") Then dgv1.Columns("PdvCta_Caj").HeaderText = "Caj"
            If dgv1.Columns.Contains("PdvCta_Hrc") Then dgv1.Columns("PdvCta_Hrc").HeaderText = "HPago"
            If dgv1.Columns.Contains("PdvCta_Con") Then dgv1.Columns("PdvCta_Con").HeaderText = "Ptr"
            dgv1.ClearSelection()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Appends the column names to the three lists; each call adds them again, which the membership
    ''' tests tolerate.
    ''' </summary>
    Public Sub PrepLists()
        listVisible.Add("PdvCta_Con")
        listVisible.Add("PdvCta_Fol")
        listVisible.Add("PdvCta_Cta")
        listVisible.Add("PdvCta_Hor")
        listVisible.Add("PdvCta_Hrc")
        listVisible.Add("PdvCta_Tot")
        listVisible.Add("PdvCta_Pos")
        listVisible.Add("PdvCta_Caj")
        ' listN2 holds the columns given the N2 number format.
        listN2.Add("PdvCta_Sub")
        listN2.Add("PdvCta_Iva")
        listN2.Add("PdvCta_Tot")

        ' listRight holds the columns aligned right.
        listRight.Add("PdvCta_Sub")
        listRight.Add("PdvCta_Iva")
        listRight.Add("PdvCta_Tot")
        listRight.Add("PdvCta_Fol")
        listRight.Add("PdvCta_Hrc")
        listRight.Add("PdvCta_Hor")
        listRight.Add("PdvCta_Con")
        listRight.Add("PdvCta_Pos")
    End Sub
    Private Sub BtnMod_Click(sender As Object, e As EventArgs) Handles BtnMod.Click
        ' Unlocks saving, cancelling and the BdPdv option; editing TxbInicial locks Save and
        ' ChkPdv again.
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        ChkPdv.Enabled = True
    End Sub
    ''' <summary>
    ''' Restores the loaded range in the textboxes and renumbers again starting from intMin, then
    ''' locks saving.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        TxbInicial.Text = CStr(intMin)
        TxbFinal.Text = CStr(intMax)
        TxbTotalFol.Text = CStr(intTotFol)

        ProcesarRango()
        BtnCancel.Enabled = False
        BtnSave.Enabled = False
        ChkPdv.Enabled = False

    End Sub
    Public Function ColumnsVisible(col As String) As Boolean
        ' Case-insensitive lookup under the current culture; ColumnsN2 and ColumnsRight apply the
        ' same rule to their lists.
        If listVisible.Contains(col, StringComparer.CurrentCultureIgnoreCase) Then
            ColumnsVisible = True
        Else
            ColumnsVisible = False
        End If
    End Function
    Public Function ColumnsN2(col As String) As Boolean
        If listN2.Contains(col, StringComparer.CurrentCultureIgnoreCase) Then
            ColumnsN2 = True
        Else
            ColumnsN2 = False
        End If
    End Function
    Public Function ColumnsRight(col As String) As Boolean
        If listRight.Contains(col, StringComparer.CurrentCultureIgnoreCase) Then
            ColumnsRight = True
        Else
            ColumnsRight = False
        End If
    End Function
    ''' <summary>
    ''' Linear variant of ProcesarRango: numbers upward from the start folio with no 999999 cap or
    ''' wrap, e.g. start 5 with 3 folios gives 5, 6, 7. Unlike ProcesarRango it leaves intFolioPdv
    ''' and the buttons unchanged.
    ''' </summary>
    Private Sub ProcesarRangov2()
        If String.IsNullOrWhiteSpace(TxbInicial.Text) Then
            TxbFinal.Clear()
            Exit Sub ' Sale si no hay dato en el campo inicial
        End If

        ' Si no hay datos cargados, salir sin mostrar alerta innecesaria
        If PdvCta Is Nothing OrElse PdvCta.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim folioInicio As Integer
        If Not Integer.TryParse(TxbInicial.Text, folioInicio) Then
            MessageBox.Show("Folio inicial inválido.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Obtener total de folios si es necesario
        If intTotFol <= 0 Then
            Dim objSumFol As Object = PdvCta.Compute("COUNT(PdvCta_Fol)", "PdvCta_Fol <> 0")
            intTotFol = If(IsDBNull(objSumFol), 0, CInt(objSumFol))

            If intTotFol <= 0 Then
                MessageBox.Show("No hay folios válidos para procesar.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        End If

        ' Folio final: incremento
        Dim folioFinal As Integer = folioInicio + intTotFol - 1
        TxbFinal.Text = folioFinal.ToString()

        ' Actualizar DataTable con secuencia de folios e incluir PdvCta_FolTxt
        Dim contador As Integer = 0
        For Each drow As DataRow In PdvCta.Rows
            Dim folioActual As Integer = If(IsDBNull(drow.Item("PdvCta_Fol")), 0, CInt(drow.Item("PdvCta_Fol")))
            If folioActual > 0 Then
                ' Each renumbered row takes the next number in table order, so gaps in the old
                ' folios close up.
                Dim nuevoFolio As Integer = folioInicio + contador
                drow.Item("PdvCta_Fol") = nuevoFolio
                drow.Item("PdvCta_FolTxt") = nuevoFolio.ToString("000000") ' Formato 6 dígitos con ceros a la izquierda
                contador += 1
            End If
        Next
    End Sub


End Class
