' One test a job, through the window as the program creates it.
Module JobTests
    ''' <summary>
    ''' Deleting the dat file first means that opening the form has to write a new one. The expected
    ''' first line is the host name upper-cased plus \SQLEXPRESS,1433, so a host named caja1 gives
    ''' CAJA1\SQLEXPRESS,1433.
    ''' </summary>
    Public Sub StartMakesTheDatFileAndUnpacksTheArchiver()
        NewWorkFolder()
        File.Delete(DatFile())
        Dim frm = OpenForm()
        Dim expected = Net.Dns.GetHostName().ToUpper() & "\SQLEXPRESS,1433"
        Check(File.ReadAllLines(DatFile())(0) = expected, "dat file: " & File.ReadAllText(DatFile()))
        Check(frm.TxbSQLSvr.Text = expected, "instance shown: " & frm.TxbSQLSvr.Text)
        Check(File.Exists("z7za.exe"), "z7za.exe not unpacked")
        ' Before any sale is loaded, Modificar, Grabar, Cancelar and the check box must all be
        ' disabled.
        Check(Not (frm.BtnMod.Enabled Or frm.BtnSave.Enabled Or frm.BtnCancel.Enabled Or frm.ChkPdv.Enabled), "buttons enabled at start")
        frm.Close()

        ' The dat file is written before the form opens again, so the instance shown must come
        ' from the file's first line and not from the host-name default.
        File.WriteAllText(DatFile(), "CAJA2\SQLEXPRESS,1433" & vbCrLf)
        Check(OpenForm().TxbSQLSvr.Text = "CAJA2\SQLEXPRESS,1433", "an existing dat file is not read")
    End Sub

    Public Sub LeerVentaShowsTheSale()
        NewWorkFolder()
        ' The dat file names an unusable instance, and the test then types Server into the box, so
        ' passing shows that the typed instance is used and written back to the dat file.
        File.WriteAllText(DatFile(), "NADIE\SQLEXPRESS,1" & vbLf)
        Dim frm = OpenForm()
        frm.TxbSQLSvr.Text = Server
        LoadSale(frm, MakeBackup("20250310"))
        ' A finished load shows "Proceso terminado." with the progress bar at 100. If it fails,
        ' the collected Messages are joined with " | " into the failure text.
        Check(frm.LblMsg.Text = "Proceso terminado." AndAlso frm.Pb1.Value = 100, "load ended with " & frm.LblMsg.Text & " " & String.Join(" | ", Messages))
        Check(File.ReadAllLines(DatFile())(0) = Server, "the typed instance is not saved")
        Check(Attached("BDPdv20250310"), "database not attached")
        ' The 20250310 backup holds 12 accounts, and each one's total must equal its subtotal plus
        ' its IVA.
        Check(PdvCta.Rows.Count = 12, "rows: " & PdvCta.Rows.Count)
        For Each r As DataRow In PdvCta.Rows
            Check(r("PdvCta_Tot") = r("PdvCta_Sub") + r("PdvCta_Iva"), "total of account " & r("PdvCta_Con"))
        Next
        ' For account 2, 250.50 + 40.08 = 290.58, compared as a Decimal.
        Check(PdvCta.Select("PdvCta_Con = 2")(0)("PdvCta_Tot") = 290.58D, "account 2 (250.50 + 40.08) totals " & PdvCta.Select("PdvCta_Con = 2")(0)("PdvCta_Tot"))
        Dim headers = frm.DGVOrders.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.HeaderText)
        ' Only the visible columns count, and they are joined in grid order.
        Check(String.Join(",", headers) = "Ptr,Folio,Cuenta,Hora,HPago,Pos,Caj,Total", "grid columns: " & String.Join(",", headers))
        Check(frm.LblFecVta.Text = "Fecha de la Venta: 2025/03/10", frm.LblFecVta.Text)
        ' There are 12 rows but only nine folios: 1209 - 1201 + 1 = 9.
        Check(frm.TxbInicial.Text = "1201" AndAlso frm.TxbFinal.Text = "1209" AndAlso frm.TxbTotalFol.Text = "9", "folios " & frm.TxbInicial.Text & " " & frm.TxbFinal.Text & " " & frm.TxbTotalFol.Text)
        Check(frm.BtnMod.Enabled AndAlso Not frm.BtnSave.Enabled, "Modificar not enabled after a load")

        ' A backup whose database has lost its PdvCta table is not shown as loaded.
        Dim zip = MakeBackup("20250313")
        ' The zip is unpacked into a new temp folder, sqlite3 drops PdvCta from the MDF, and 7za u
        ' writes it back, so the same zip path now holds a database without that table.
        Run("bash", "-c ""cd $(mktemp -d) && 7za x '" & zip & "' && sqlite3 bdpdv/BDPdv20250313_Data.MDF 'DROP TABLE PdvCta' && 7za u '" & zip & "' bdpdv""")
        LoadSale(frm, zip)
        ' Reading that database must end in "Error en proceso." with "Error al leer Base de datos"
        ' instead of a loaded view.
        Check(frm.LblMsg.Text = "Error en proceso." AndAlso Messages.Contains("Error al leer Base de datos"), "load without PdvCta ended with " & frm.LblMsg.Text & " " & String.Join(" | ", Messages))
    End Sub

    Public Sub NewFolioInicialRenumbersTheAccounts()
        Dim frm = LoadedForm()
        ' With Folio Inicial 500, the i-th account in FolioOrder gets 500 + i, so the ninth
        ' account ends at 508.
        Renumber(frm, "500")
        Dim byAccount = Folios()
        For i = 0 To FolioOrder.Length - 1
            Check(byAccount(FolioOrder(i)) = 500 + i, "account " & FolioOrder(i) & " got " & byAccount(FolioOrder(i)))
        Next
        ' Accounts 3, 7 and 11 hold folio 0, and renumbering must leave them at 0.
        Check(byAccount(3) = 0 AndAlso byAccount(7) = 0 AndAlso byAccount(11) = 0, "a zero folio was renumbered")
        ' The text folio is padded to six digits, so 500 becomes "000500".
        Check(PdvCta.Select("PdvCta_Con = 2")(0)("PdvCta_FolTxt") = "000500", "PdvCta_FolTxt not six digits")
        Check(frm.TxbFinal.Text = "508", "Folio Final: " & frm.TxbFinal.Text)
    End Sub

    Public Sub ModificarEnablesSaving()
        Dim frm = LoadedForm()
        frm.BtnMod.PerformClick()
        Check(frm.BtnSave.Enabled AndAlso frm.BtnCancel.Enabled AndAlso frm.ChkPdv.Enabled, "Modificar did not enable Grabar, Cancelar and the check box")
    End Sub

    Public Sub CancelarPutsTheLoadedFoliosBack()
        Dim frm = LoadedForm()
        ' The folios are renumbered before Modificar, so Cancelar has to restore the loaded values
        ' 1201 to 1209 in FolioOrder order.
        Renumber(frm, "500")
        frm.BtnMod.PerformClick()
        frm.BtnCancel.PerformClick()
        Dim byAccount = Folios()
        For i = 0 To FolioOrder.Length - 1
            Check(byAccount(FolioOrder(i)) = 1201 + i, "account " & FolioOrder(i) & " got " & byAccount(FolioOrder(i)))
        Next
        Check(Not (frm.BtnCancel.Enabled Or frm.BtnSave.Enabled Or frm.ChkPdv.Enabled), "Cancelar left buttons enabled")
    End Sub

    Public Sub GrabarVentaWritesANewBackup()
        Dim frm = LoadedForm()
        Renumber(frm, "500")
        frm.BtnMod.PerformClick()
        ' The save is expected to detach the sale's database and to keep the loaded archive under
        ' Original_SetPdv in the year folder.
        Save(frm)
        Check(frm.LblMsg.Text = "Proceso terminado.", "save ended with " & frm.LblMsg.Text & " " & String.Join(" | ", Messages))
        Check(Not Attached("BDPdv20250310"), "database not detached")
        Check(File.Exists(BackupRoot & "2025/Original_SetPdv/BK20250310.zip"), "original not kept")

        ' Loading the rewritten BK20250310.zip again shows whether folios 500 to 508 were written
        ' into it.
        LoadSale(frm, BackupRoot & "2025/BK20250310.zip")
        Check(frm.TxbInicial.Text = "500" AndAlso frm.TxbFinal.Text = "508", "new backup holds " & frm.TxbInicial.Text & "-" & frm.TxbFinal.Text)
    End Sub

    Public Sub CambiarFolioInicialPdvMovesTheLiveCounter()
        ' Emptying BdPdv's PdvCta first leaves no charged accounts, so with the check box ticked
        ' the save may set PdvFol_FolSat to the last new folio, 508.
        Query("BdPdv", "DELETE FROM PdvCta")
        Dim frm = LoadedForm()
        Renumber(frm, "500")
        frm.BtnMod.PerformClick()
        frm.ChkPdv.Checked = True
        Save(frm)
        Check(frm.LblMsg.Text = "Proceso terminado." AndAlso Messages.Count = 0, "save ended with " & frm.LblMsg.Text & " " & String.Join(" | ", Messages))
        Check(Query("BdPdv", "SELECT PdvFol_FolSat FROM PdvFol").Rows(0)(0) = 508, "PdvFol_FolSat not set to the last folio")
    End Sub

    Public Sub ClosingDropsTheDatabasesAndTmpBD()
        Dim frm = LoadedForm()
        ' A second sale is loaded before closing, so the test checks that closing drops both
        ' attached databases and not only the latest, and that it deletes tmpBD.
        LoadSale(frm, MakeBackup("20250311"))
        frm.Close()
        Check(Not Attached("BDPdv20250310") AndAlso Not Attached("BDPdv20250311"), "a database is still attached")
        Check(Not Directory.Exists("tmpBD"), "tmpBD not deleted")
    End Sub
End Module
