' Runs every Public Sub of the *Tests modules and closes with "N passed, N failed". Needs a
' display (Xvfb), MONO_IOMAP=all and the SQL Server stand-in named by SETPDV_TEST_SERVER.
Module Harness
    Public ReadOnly Server As String = Environment.GetEnvironmentVariable("SETPDV_TEST_SERVER")
    Public ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Public BackupRoot As String
    ''' <summary>Texts of the message boxes the program showed, answered with their default button.</summary>
    Public Messages As New List(Of String)
    ''' <summary>The file the next open-file dialog is answered with.</summary>
    Public FileToOpen As String
    Private WithEvents DialogTimer As New Timer With {.Interval = 100}

    <STAThread>
    Function Main() As Integer
        Dim passed = 0, failed = 0
        For Each t In GetType(Harness).Assembly.GetTypes().Where(Function(x) x.Name.EndsWith("Tests"))
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                Try
                    m.Invoke(Nothing, Nothing)
                    passed += 1
                    Console.WriteLine("PASS " & m.Name)
                Catch ex As TargetInvocationException
                    failed += 1
                    Console.WriteLine("FAIL " & m.Name & ": " & ex.InnerException.ToString())
                End Try
            Next
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

    ''' <summary>A new working folder holding the .dat file (named after the running exe) for the
    ''' stand-in, and a new backup root.</summary>
    Public Sub NewWorkFolder()
        For Each frm In Application.OpenForms.OfType(Of FrmSetPdv).ToList()
            frm.Close()
        Next
        Dim folder = Path.Combine(Path.GetTempPath(), "setpdv-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ChDir(folder)
        ' Mono cannot start a process in a folder written with "\" (the archiver's working folders
        ' folder\ and folder\tmpBD), so links of those names point at the real folders.
        Run("bash", "-c ""ln -s '" & folder & "' '" & folder & "\'; ln -s '" & folder & "/tmpBD' '" & folder & "\tmpBD'""")
        File.WriteAllText(DatFile(), Server & vbLf)
        BackupRoot = Path.Combine(folder, "bak") & "/"
        Environment.SetEnvironmentVariable("SETPDV_BAKPATH", BackupRoot)
        Messages.Clear()
    End Sub

    Public Function DatFile() As String
        Return Path.GetFileNameWithoutExtension(Application.ExecutablePath) & ".dat"
    End Function

    ''' <summary>Opens the window as the program does.</summary>
    Public Function OpenForm() As FrmSetPdv
        Dim frm As New FrmSetPdv
        frm.Show()
        DialogTimer.Start()
        Pump(Function() True)
        Return frm
    End Function

    ''' <summary>Runs the message loop until the condition holds (60 s at most).</summary>
    Public Sub Pump(condition As Func(Of Boolean))
        Dim until = Date.Now.AddSeconds(60)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(20)
            Application.DoEvents()
        Loop Until condition() OrElse Date.Now > until
        If Not condition() Then Throw New TimeoutException("Timed out; messages: " & String.Join(" | ", Messages))
    End Sub

    ''' <summary>Makes a sample backup BKyyyyMMdd.zip under the backup root with stubs/make-backup.sh.</summary>
    Public Function MakeBackup(day As String) As String
        Return Run("bash", """" & Repo & "/stubs/make-backup.sh"" " & day & " """ & BackupRoot.TrimEnd("/"c) & """")
    End Function

    ''' <summary>Runs a command and returns its output.</summary>
    Public Function Run(file As String, arguments As String) As String
        Dim p = Process.Start(New ProcessStartInfo(file, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output = p.StandardOutput.ReadToEnd().Trim()
        p.WaitForExit()
        Return output
    End Function

    ''' <summary>Clicks "Leer Venta", picks the file in the dialog and waits for the load to end.</summary>
    Public Sub LoadSale(frm As FrmSetPdv, zip As String)
        FileToOpen = zip
        frm.BtnOpenOrder.PerformClick()
        Pump(Function() Not frm.BGWLeer.IsBusy AndAlso Ended(frm))
    End Sub

    ''' <summary>Clicks "Grabar venta" and waits for the save to end.</summary>
    Public Sub Save(frm As FrmSetPdv)
        frm.BtnSave.PerformClick()
        Pump(Function() Not frm.BGWGrabar.IsBusy AndAlso Ended(frm))
    End Sub

    ''' <summary>A load or save has ended when the status line says how.</summary>
    Private Function Ended(frm As FrmSetPdv) As Boolean
        Return frm.LblMsg.Text = "Proceso terminado." OrElse frm.LblMsg.Text = "Error en proceso."
    End Function

    ''' <summary>Types a start folio and presses Enter.</summary>
    Public Sub Renumber(frm As FrmSetPdv, start As String)
        frm.TxbInicial.Text = start
        GetType(FrmSetPdv).GetMethod("TxbInicial_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {frm.TxbInicial, New KeyEventArgs(Keys.Enter)})
    End Sub

    ''' <summary>Runs SQL on the stand-in, its values as @p0, @p1, ….</summary>
    Public Function Query(database As String, sql As String, ParamArray values As Object()) As DataTable
        Dim table As New DataTable
        Using adapter As New SqlDataAdapter(sql, "Server=" & Server & ";uid=sa;pwd=x;database=" & database)
            For i = 0 To values.Length - 1
                adapter.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
            Next
            adapter.Fill(table)
        End Using
        Return table
    End Function

    Public Function Attached(database As String) As Boolean
        Return Query("master", "select name from master.dbo.sysdatabases where name=@p0", database).Rows.Count = 1
    End Function

    ''' <summary>Folios of the loaded sale by account (PdvCta_Con).</summary>
    Public Function Folios() As Dictionary(Of Integer, Integer)
        Return PdvCta.Rows.Cast(Of DataRow).ToDictionary(Function(r) CInt(r("PdvCta_Con")), Function(r) CInt(r("PdvCta_Fol")))
    End Function

    ''' <summary>The sample sale's accounts in folio order (1201 … 1209); 3, 7 and 11 have folio 0.</summary>
    Public ReadOnly FolioOrder As Integer() = {2, 4, 1, 6, 5, 8, 10, 9, 12}

    ''' <summary>Opens the window and loads the sample sale of 2025-03-10.</summary>
    Public Function LoadedForm() As FrmSetPdv
        NewWorkFolder()
        Dim frm = OpenForm()
        LoadSale(frm, MakeBackup("20250310"))
        Check(frm.LblMsg.Text = "Proceso terminado.", "the sale did not load: " & String.Join(" | ", Messages))
        Return frm
    End Function

    Public Sub Check(condition As Boolean, what As String)
        If Not condition Then Throw New Exception(what)
    End Sub

    ''' <summary>Answers the program's dialogs: a file dialog with FileToOpen, a message box with
    ''' its default button, keeping its text.</summary>
    Private Sub DialogTimer_Tick(sender As Object, e As EventArgs) Handles DialogTimer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing AndAlso f.Visible Then
                Messages.Add(CStr(text.GetValue(f)))
                f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
            ElseIf f.GetType().Name = "DialogForm" AndAlso f.Visible AndAlso FileToOpen IsNot Nothing Then
                Dim controls = AllControls(f)
                controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown AndAlso c.GetType() Is GetType(ComboBox)).Text = FileToOpen
                FileToOpen = Nothing
                controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
            End If
        Next
    End Sub

    Private Function AllControls(parent As Control) As List(Of Control)
        Dim list As New List(Of Control)
        For Each c As Control In parent.Controls
            list.Add(c)
            list.AddRange(AllControls(c))
        Next
        Return list
    End Function
End Module
