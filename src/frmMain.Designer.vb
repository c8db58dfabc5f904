<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.cmdCreateDatabase = New System.Windows.Forms.Button
        Me.dgv = New System.Windows.Forms.DataGridView
        Me.bs = New System.Windows.Forms.BindingSource(Me.components)
        Me.cmdInsertViaSQL = New System.Windows.Forms.Button
        Me.cmdDisplayUserDataWithKey = New System.Windows.Forms.Button
        Me.cmdInsertViaStoredProcedure = New System.Windows.Forms.Button
        Me.cmdDisplayUserDataWithOutKey = New System.Windows.Forms.Button
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdCreateDatabase
        '
        Me.cmdCreateDatabase.ForeColor = System.Drawing.Color.Maroon
        Me.cmdCreateDatabase.Location = New System.Drawing.Point(12, 240)
        Me.cmdCreateDatabase.Name = "cmdCreateDatabase"
        Me.cmdCreateDatabase.Size = New System.Drawing.Size(190, 23)
        Me.cmdCreateDatabase.TabIndex = 39
        Me.cmdCreateDatabase.Text = "Create Database"
        Me.cmdCreateDatabase.UseVisualStyleBackColor = True
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Location = New System.Drawing.Point(3, 3)
        Me.dgv.Name = "dgv"
        Me.dgv.Size = New System.Drawing.Size(809, 231)
        Me.dgv.TabIndex = 40
        '
        'cmdInsertViaSQL
        '
        Me.cmdInsertViaSQL.Location = New System.Drawing.Point(216, 240)
        Me.cmdInsertViaSQL.Name = "cmdInsertViaSQL"
        Me.cmdInsertViaSQL.Size = New System.Drawing.Size(190, 23)
        Me.cmdInsertViaSQL.TabIndex = 46
        Me.cmdInsertViaSQL.Text = "Insert Via SQL"
        Me.cmdInsertViaSQL.UseVisualStyleBackColor = True
        '
        'cmdDisplayUserDataWithKey
        '
        Me.cmdDisplayUserDataWithKey.Location = New System.Drawing.Point(216, 298)
        Me.cmdDisplayUserDataWithKey.Name = "cmdDisplayUserDataWithKey"
        Me.cmdDisplayUserDataWithKey.Size = New System.Drawing.Size(190, 23)
        Me.cmdDisplayUserDataWithKey.TabIndex = 48
        Me.cmdDisplayUserDataWithKey.Text = "Display Users Data with Key"
        Me.cmdDisplayUserDataWithKey.UseVisualStyleBackColor = True
        '
        'cmdInsertViaStoredProcedure
        '
        Me.cmdInsertViaStoredProcedure.Location = New System.Drawing.Point(216, 269)
        Me.cmdInsertViaStoredProcedure.Name = "cmdInsertViaStoredProcedure"
        Me.cmdInsertViaStoredProcedure.Size = New System.Drawing.Size(190, 23)
        Me.cmdInsertViaStoredProcedure.TabIndex = 50
        Me.cmdInsertViaStoredProcedure.Text = "Insert Via Stored Procedure"
        Me.cmdInsertViaStoredProcedure.UseVisualStyleBackColor = True
        '
        'cmdDisplayUserDataWithOutKey
        '
        Me.cmdDisplayUserDataWithOutKey.Location = New System.Drawing.Point(443, 298)
        Me.cmdDisplayUserDataWithOutKey.Name = "cmdDisplayUserDataWithOutKey"
        Me.cmdDisplayUserDataWithOutKey.Size = New System.Drawing.Size(190, 23)
        Me.cmdDisplayUserDataWithOutKey.TabIndex = 51
        Me.cmdDisplayUserDataWithOutKey.Text = "Display Users Data without Key"
        Me.cmdDisplayUserDataWithOutKey.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(815, 330)
        Me.Controls.Add(Me.cmdDisplayUserDataWithOutKey)
        Me.Controls.Add(Me.cmdInsertViaStoredProcedure)
        Me.Controls.Add(Me.cmdDisplayUserDataWithKey)
        Me.Controls.Add(Me.cmdInsertViaSQL)
        Me.Controls.Add(Me.dgv)
        Me.Controls.Add(Me.cmdCreateDatabase)
        Me.Name = "frmMain"
        Me.Text = "Symmetric Key"
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdCreateDatabase As System.Windows.Forms.Button
    Friend WithEvents dgv As System.Windows.Forms.DataGridView
    Friend WithEvents bs As System.Windows.Forms.BindingSource
    Friend WithEvents cmdInsertViaSQL As System.Windows.Forms.Button
    Friend WithEvents cmdDisplayUserDataWithKey As System.Windows.Forms.Button
    Friend WithEvents cmdInsertViaStoredProcedure As System.Windows.Forms.Button
    Friend WithEvents cmdDisplayUserDataWithOutKey As System.Windows.Forms.Button

End Class
