<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmSetPdv
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.LblMsg = New System.Windows.Forms.Label()
        Me.Pb1 = New System.Windows.Forms.ProgressBar()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TxbSQLSvr = New System.Windows.Forms.TextBox()
        Me.BtnMod = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxbTotalFol = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxbInicial = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxbFinal = New System.Windows.Forms.TextBox()
        Me.BtnOpenOrder = New System.Windows.Forms.Button()
        Me.DGVOrders = New System.Windows.Forms.DataGridView()
        Me.BGWGrabar = New System.ComponentModel.BackgroundWorker()
        Me.BGWLeer = New System.ComponentModel.BackgroundWorker()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.LblFecVta = New System.Windows.Forms.Label()
        Me.ChkPdv = New System.Windows.Forms.CheckBox()
        Me.GroupBox3.SuspendLayout()
        CType(Me.DGVOrders, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LblMsg
        '
        Me.LblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblMsg.Location = New System.Drawing.Point(12, 384)
        Me.LblMsg.Name = "LblMsg"
        Me.LblMsg.Size = New System.Drawing.Size(614, 13)
        Me.LblMsg.TabIndex = 109
        '
        'Pb1
        '
        Me.Pb1.Location = New System.Drawing.Point(12, 373)
        Me.Pb1.Name = "Pb1"
        Me.Pb1.Size = New System.Drawing.Size(614, 8)
        Me.Pb1.TabIndex = 108
        '
        'BtnSave
        '
        Me.BtnSave.Location = New System.Drawing.Point(552, 319)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(74, 48)
        Me.BtnSave.TabIndex = 107
        Me.BtnSave.Text = "Grabar venta"
        Me.BtnSave.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(455, 12)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(67, 13)
        Me.Label5.TabIndex = 106
        Me.Label5.Text = "Instancia:"
        '
        'TxbSQLSvr
        '
        Me.TxbSQLSvr.Location = New System.Drawing.Point(450, 28)
        Me.TxbSQLSvr.Name = "TxbSQLSvr"
        Me.TxbSQLSvr.Size = New System.Drawing.Size(176, 20)
        Me.TxbSQLSvr.TabIndex = 105
        '
        'BtnMod
        '
        Me.BtnMod.Location = New System.Drawing.Point(552, 252)
        Me.BtnMod.Name = "BtnMod"
        Me.BtnMod.Size = New System.Drawing.Size(74, 51)
        Me.BtnMod.TabIndex = 104
        Me.BtnMod.Text = "Modificar Folios"
        Me.BtnMod.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.TxbTotalFol)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.TxbInicial)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.TxbFinal)
        Me.GroupBox3.Location = New System.Drawing.Point(450, 130)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(176, 107)
        Me.GroupBox3.TabIndex = 101
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Folios"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(23, 72)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(79, 13)
        Me.Label4.TabIndex = 71
        Me.Label4.Text = "Total Folios"
        '
        'TxbTotalFol
        '
        Me.TxbTotalFol.Location = New System.Drawing.Point(107, 69)
        Me.TxbTotalFol.MaxLength = 8
        Me.TxbTotalFol.Name = "TxbTotalFol"
        Me.TxbTotalFol.ReadOnly = True
        Me.TxbTotalFol.Size = New System.Drawing.Size(53, 20)
        Me.TxbTotalFol.TabIndex = 70
        Me.TxbTotalFol.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(17, 20)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(85, 13)
        Me.Label2.TabIndex = 68
        Me.Label2.Text = "Folio Inicial"
        '
        'TxbInicial
        '
        Me.TxbInicial.Location = New System.Drawing.Point(107, 17)
        Me.TxbInicial.MaxLength = 8
        Me.TxbInicial.Name = "TxbInicial"
        Me.TxbInicial.Size = New System.Drawing.Size(53, 20)
        Me.TxbInicial.TabIndex = 65
        Me.TxbInicial.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(29, 46)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(73, 13)
        Me.Label3.TabIndex = 69
        Me.Label3.Text = "Folio Final"
        '
        'TxbFinal
        '
        Me.TxbFinal.Location = New System.Drawing.Point(107, 43)
        Me.TxbFinal.MaxLength = 8
        Me.TxbFinal.Name = "TxbFinal"
        Me.TxbFinal.ReadOnly = True
        Me.TxbFinal.Size = New System.Drawing.Size(53, 20)
        Me.TxbFinal.TabIndex = 66
        Me.TxbFinal.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'BtnOpenOrder
        '
        Me.BtnOpenOrder.Location = New System.Drawing.Point(546, 54)
        Me.BtnOpenOrder.Name = "BtnOpenOrder"
        Me.BtnOpenOrder.Size = New System.Drawing.Size(80, 37)
        Me.BtnOpenOrder.TabIndex = 100
        Me.BtnOpenOrder.Text = "Leer Venta"
        Me.BtnOpenOrder.UseVisualStyleBackColor = True
        '
        'DGVOrders
        '
        Me.DGVOrders.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGVOrders.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.DGVOrders.Location = New System.Drawing.Point(12, 12)
        Me.DGVOrders.Name = "DGVOrders"
        Me.DGVOrders.Size = New System.Drawing.Size(430, 355)
        Me.DGVOrders.TabIndex = 99
        '
        'BGWGrabar
        '
        Me.BGWGrabar.WorkerReportsProgress = True
        Me.BGWGrabar.WorkerSupportsCancellation = True
        '
        'BGWLeer
        '
        Me.BGWLeer.WorkerReportsProgress = True
        Me.BGWLeer.WorkerSupportsCancellation = True
        '
        'BtnCancel
        '
        Me.BtnCancel.Location = New System.Drawing.Point(450, 252)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(74, 30)
        Me.BtnCancel.TabIndex = 110
        Me.BtnCancel.Text = "Cancelar"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'LblFecVta
        '
        Me.LblFecVta.Location = New System.Drawing.Point(447, 104)
        Me.LblFecVta.Name = "LblFecVta"
        Me.LblFecVta.Size = New System.Drawing.Size(189, 13)
        Me.LblFecVta.TabIndex = 111
        Me.LblFecVta.Text = "Fecha de la Venta :           "
        Me.LblFecVta.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ChkPdv
        '
        Me.ChkPdv.Location = New System.Drawing.Point(448, 319)
        Me.ChkPdv.Name = "ChkPdv"
        Me.ChkPdv.Size = New System.Drawing.Size(105, 48)
        Me.ChkPdv.TabIndex = 112
        Me.ChkPdv.Text = "Cambiar Folio Inicial Pdv"
        Me.ChkPdv.UseVisualStyleBackColor = True
        '
        'FrmSetPdv
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(636, 407)
        Me.Controls.Add(Me.ChkPdv)
        Me.Controls.Add(Me.LblFecVta)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.LblMsg)
        Me.Controls.Add(Me.Pb1)
        Me.Controls.Add(Me.BtnSave)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TxbSQLSvr)
        Me.Controls.Add(Me.BtnMod)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.BtnOpenOrder)
        Me.Controls.Add(Me.DGVOrders)
        Me.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmSetPdv"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Modificar Folios Pdv"
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.DGVOrders, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblMsg As Label
    Friend WithEvents Pb1 As ProgressBar
    Friend WithEvents BtnSave As Button
    Friend WithEvents Label5 As Label
    Friend WithEvents TxbSQLSvr As TextBox
    Friend WithEvents BtnMod As Button
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents Label4 As Label
    Friend WithEvents TxbTotalFol As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents TxbInicial As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents TxbFinal As TextBox
    Friend WithEvents BtnOpenOrder As Button
    Friend WithEvents DGVOrders As DataGridView
    Friend WithEvents BGWGrabar As System.ComponentModel.BackgroundWorker
    Friend WithEvents BGWLeer As System.ComponentModel.BackgroundWorker
    Friend WithEvents BtnCancel As Button
    Friend WithEvents LblFecVta As Label
    Friend WithEvents ChkPdv As CheckBox
End Class
