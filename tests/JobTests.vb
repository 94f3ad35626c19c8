' One test a job of JOBS.md, through the window as the program creates it.
Module JobTests
    Public Sub LeerVentaShowsTheSale()
        NewWorkFolder()
        Dim frm = OpenForm()
        Dim zip = MakeBackup("20250310")
        LoadSale(frm, zip)
        Check(frm.LblMsg.Text = "Proceso terminado.", "load ended with [" & mExitCode & mStr7zMsg & mStr7zMsgError & "] " & frm.LblMsg.Text & " " & String.Join("|", Messages))
        Check(PdvCta.Rows.Count = 12, "rows " & PdvCta.Rows.Count)
        frm.Close()
    End Sub
End Module
