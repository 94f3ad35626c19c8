' The rules, branches and error paths the jobs rest on.
Module RuleTests
    Public Sub ArchiverRoundTripsAFolder()
        NewWorkFolder()
        Dim frm = OpenForm()
        ' The archive is built from the contents of BDPdv1 through the trailing \*, so bdpdv sits
        ' at the archive root and comes back under tmpBD/copia/bdpdv.
        Directory.CreateDirectory("tmpBD/BDPdv1/bdpdv")
        File.WriteAllText("tmpBD/BDPdv1/bdpdv/a.MDF", "datos")
        ' The archiver gets backslash paths built on mPathRootBin, while the checks read relative
        ' forward-slash paths. Both archiver calls return a Boolean and leave their error text in
        ' mStr7zMsgError.
        Dim zip = mPathRootBin & "prueba.zip"
        Check(frm.AddTo7z(zip, mPathRootBin & "tmpBD\BDPdv1\*"), "AddTo7z failed: " & mStr7zMsgError)
        Check(frm.Extract7z(zip, mPathRootBin & "tmpBD\copia"), "Extract7z failed: " & mStr7zMsgError)
        Check(File.ReadAllText("tmpBD/copia/bdpdv/a.MDF") = "datos", "the archive does not give the folder back")
    End Sub

    Public Sub RenumberingWrapsAndRefusesBadStarts()
        Dim frm = LoadedForm()
        ' Numbering wraps from 999999 back to 1. Starting at 999995, the nine accounts get 999995
        ' to 999999 and then 1 to 4, so Folio Final is 4.
        Renumber(frm, "999995")
        Dim byAccount = Folios()
        Dim expected = {999995, 999996, 999997, 999998, 999999, 1, 2, 3, 4}
        For i = 0 To FolioOrder.Length - 1
            Check(byAccount(FolioOrder(i)) = expected(i), "account " & FolioOrder(i) & " got " & byAccount(FolioOrder(i)))
        Next
        Check(frm.TxbFinal.Text = "4", "Folio Final after the wrap: " & frm.TxbFinal.Text)

        ' 0 and 1000000 lie just outside 1 to 999999. Each must be refused with "entre 1 y
        ' 999999", and account 2 must keep 999995 from the wrap.
        For Each bad In {"0", "1000000"}
            ' Clearing Messages before each start makes Messages(0) that start's own refusal.
            Messages.Clear()
            Renumber(frm, bad)
            Pump(Function() Messages.Count > 0)
            Check(Messages(0).Contains("entre 1 y 999999") AndAlso Folios()(2) = 999995, "start " & bad & " was not refused")
        Next

        Renumber(frm, "")
        Check(frm.TxbFinal.Text = "", "an empty start does not clear Folio Final")

        ' Only the digits of "7a0b" are kept, which gives "70", and account 2, first in
        ' FolioOrder, gets folio 70.
        Renumber(frm, "7a0b")
        Check(frm.TxbInicial.Text = "70" AndAlso Folios()(2) = 70, "a pasted start keeps its non-digits")
    End Sub

    Public Sub BackupWithoutItsMdfIsReported()
        NewWorkFolder()
        Dim frm = OpenForm()
        Dim zip = MakeBackup("20250312")
        ' Deleting the MDF from the archive with 7za d means the load has to report the missing
        ' file, write it to SetPdv_Errors.log, keep Modificar disabled and attach nothing.
        Run("7za", "d """ & zip & """ bdpdv/BDPdv20250312_Data.MDF")
        LoadSale(frm, zip)
        Check(frm.LblMsg.Text = "Error en proceso." AndAlso Not frm.BtnMod.Enabled, "load ended with " & frm.LblMsg.Text)
        Check(Messages.Any(Function(m) m.Contains("BDPdv20250312_Data.MDF No Encontrado!!")), "no message: " & String.Join(" | ", Messages))
        Check(File.ReadAllText("SetPdv_Errors.log").Contains("_Data.MDF No Encontrado!!"), "not logged")
        Check(Not Attached("BDPdv20250312"), "attached without its MDF")
    End Sub

    Public Sub UnreachableServerShowsTheConnectionError()
        NewWorkFolder()
        Dim frm = OpenForm()
        ' Port 1 on localhost cannot be reached, so the load must fail and show a message that
        ' contains "SNI".
        frm.TxbSQLSvr.Text = "localhost\SQLEXPRESS,1"
        LoadSale(frm, MakeBackup("20250310"))
        Check(frm.LblMsg.Text = "Error en proceso.", "load ended with " & frm.LblMsg.Text)
        Check(Messages.Any(Function(m) m.Contains("SNI")), "no connection error: " & String.Join(" | ", Messages))
    End Sub

    Public Sub SecondLoadDropsTheFirstDatabase()
        Dim frm = LoadedForm()
        ' Loading a second date must detach the first date's database and show the new sale date.
        LoadSale(frm, MakeBackup("20250311"))
        Check(Not Attached("BDPdv20250310") AndAlso Attached("BDPdv20250311"), "the first database is still attached")
        Check(frm.LblFecVta.Text = "Fecha de la Venta: 2025/03/11", frm.LblFecVta.Text)
    End Sub

    Public Sub SecondSaveKeepsTheFirstOriginal()
        Dim frm = LoadedForm()
        ' The same sale is saved twice. The first save keeps the loaded archive as BK20250310.zip,
        ' and the second, finding that name taken, must use a name like BK20250310_ followed by 8
        ' digits, an underscore and 6 digits.
        For Each start In {"500", "700"}
            Renumber(frm, start)
            frm.BtnMod.PerformClick()
            Save(frm)
            Check(frm.LblMsg.Text = "Proceso terminado.", "save ended with " & frm.LblMsg.Text & " " & String.Join(" | ", Messages))
            ' The rewritten archive is reloaded each round, so the second save starts from the
            ' version numbered from 500.
            LoadSale(frm, BackupRoot & "2025/BK20250310.zip")
        Next
        Check(frm.TxbInicial.Text = "700", "the second save is not in the backup")
        Dim originals = Directory.GetFiles(BackupRoot & "2025/Original_SetPdv").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToList()
        Check(originals.Count = 2 AndAlso originals(0) = "BK20250310.zip" AndAlso Text.RegularExpressions.Regex.IsMatch(originals(1), "^BK20250310_\d{8}_\d{6}\.zip$"), "originals: " & String.Join(",", originals))

        LoadSale(frm, BackupRoot & "2025/Original_SetPdv/BK20250310.zip")
        ' The first original must still hold the loaded folios starting at 1201, which shows the
        ' second save did not overwrite it.
        Check(frm.TxbInicial.Text = "1201", "the first original was overwritten")
    End Sub

    ''' <summary>Grabar with the check box: BdPdv's counter moves only while no account is charged.</summary>
    Private Function SaveWithLiveCounter(start As String) As FrmSetPdv
        Dim frm = LoadedForm()
        Renumber(frm, start)
        frm.BtnMod.PerformClick()
        frm.ChkPdv.Checked = True
        Save(frm)
        Return frm
    End Function

    Private Function LiveCounter() As Integer
        ' This reads PdvFol_FolSat from the first row of PdvFol in BdPdv.
        Return Query("BdPdv", "SELECT PdvFol_FolSat FROM PdvFol").Rows(0)(0)
    End Function

    Public Sub LiveCounterOnlyMovesWithoutChargedAccounts()
        ' First case: one account with folio 0 and the counter reset to 0. Saving from 300 must
        ' move the counter to 308 and raise no message.
        Query("BdPdv", "DELETE FROM PdvCta")
        Query("BdPdv", "INSERT INTO PdvCta (PdvCta_Con, PdvCta_Fol) VALUES (@p0, @p1)", 1, 0)
        Query("BdPdv", "UPDATE PdvFol SET PdvFol_FolSat = @p0", 0)
        SaveWithLiveCounter("300")
        Check(LiveCounter() = 308 AndAlso Messages.Count = 0, "open accounts: counter " & LiveCounter() & " " & String.Join(" | ", Messages))

        ' Account 2 with folio 77 counts as charged. Saving from 400 must leave the counter at
        ' 308, warn with "Ultimo folio: 77." and still finish saving the sale.
        Query("BdPdv", "INSERT INTO PdvCta (PdvCta_Con, PdvCta_Fol) VALUES (@p0, @p1)", 2, 77)
        Dim frm = SaveWithLiveCounter("400")
        Pump(Function() Messages.Count > 0)
        Check(Messages(0).Contains("Ultimo folio: 77.") AndAlso LiveCounter() = 308, "charged accounts: counter " & LiveCounter() & " " & String.Join(" | ", Messages))
        Check(frm.LblMsg.Text = "Proceso terminado.", "the sale itself was not saved")
        ' PdvCta is emptied again so later tests start with no charged accounts.
        Query("BdPdv", "DELETE FROM PdvCta")
    End Sub

    Public Sub MissingBdPdvIsReported()
        ' The data and log file names are read before the detach so the Finally block can attach
        ' BdPdv again even when the check fails.
        Dim file = CStr(Query("master", "select filename from master.dbo.sysdatabases where name=@p0", "BdPdv").Rows(0)(0))
        Dim log = CStr(Query("master", "select logname from master.dbo.sysdatabases where name=@p0", "BdPdv").Rows(0)(0))
        Query("master", "EXEC sp_detach_db @p0", "BdPdv")
        Try
            SaveWithLiveCounter("300")
            Pump(Function() Messages.Count > 0)
            Check(Messages(0).Contains("BdPdv no existe"), "no warning: " & String.Join(" | ", Messages))
        Finally
            ' T-SQL takes no parameter for an attached file's name.
            Query("master", "CREATE DATABASE [BdPdv] ON (FILENAME = '" & file.Replace("'", "''") & "'), (FILENAME = '" & log.Replace("'", "''") & "') FOR ATTACH")
        End Try
    End Sub
End Module
