<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.dgdCriterias = New System.Windows.Forms.DataGridView
        Me.dgdSearch = New System.Windows.Forms.DataGridView
        CType(Me.dgdCriterias, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgdSearch, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgdCriterias
        '
        Me.dgdCriterias.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgdCriterias.Location = New System.Drawing.Point(28, 8)
        Me.dgdCriterias.Name = "dgdCriterias"
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dgdCriterias.RowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgdCriterias.Size = New System.Drawing.Size(717, 164)
        Me.dgdCriterias.TabIndex = 0
        '
        'dgdSearch
        '
        Me.dgdSearch.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgdSearch.Location = New System.Drawing.Point(28, 178)
        Me.dgdSearch.Name = "dgdSearch"
        Me.dgdSearch.Size = New System.Drawing.Size(717, 410)
        Me.dgdSearch.TabIndex = 1
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(786, 600)
        Me.Controls.Add(Me.dgdSearch)
        Me.Controls.Add(Me.dgdCriterias)
        Me.Name = "Form1"
        Me.Text = "Form1"
        CType(Me.dgdCriterias, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgdSearch, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgdCriterias As System.Windows.Forms.DataGridView
    Friend WithEvents dgdSearch As System.Windows.Forms.DataGridView

End Class
