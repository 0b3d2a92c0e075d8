<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ContactResultsForm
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
        Me.btnCloses = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.ListView1 = New System.Windows.Forms.ListView
        Me.colCustomerName = New System.Windows.Forms.ColumnHeader
        Me.colCompanyName = New System.Windows.Forms.ColumnHeader
        Me.colEntryID = New System.Windows.Forms.ColumnHeader
        Me.SuspendLayout()
        '
        'btnCloses
        '
        Me.btnCloses.Location = New System.Drawing.Point(358, 155)
        Me.btnCloses.Name = "btnCloses"
        Me.btnCloses.Size = New System.Drawing.Size(75, 23)
        Me.btnCloses.TabIndex = 1
        Me.btnCloses.Text = "&Close"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(119, 31)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(226, 79)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "No contacts found"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Label1.Visible = False
        '
        'ListView1
        '
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colCustomerName, Me.colCompanyName, Me.colEntryID})
        Me.ListView1.FullRowSelect = True
        Me.ListView1.Location = New System.Drawing.Point(-2, 1)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(466, 135)
        Me.ListView1.TabIndex = 4
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'colCustomerName
        '
        Me.colCustomerName.Name = "colCustomerName"
        Me.colCustomerName.Text = "Customer Name"
        Me.colCustomerName.Width = 192
        '
        'colCompanyName
        '
        Me.colCompanyName.Name = "colCompanyName"
        Me.colCompanyName.Text = "Company Name"
        Me.colCompanyName.Width = 497
        '
        'colEntryID
        '
        Me.colEntryID.Name = "colEntryID"
        Me.colEntryID.Text = "EntryID"
        Me.colEntryID.Width = 0
        '
        'ContactResultsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(462, 190)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.btnCloses)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ContactResultsForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Contact Results"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnCloses As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents colCustomerName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colCompanyName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colEntryID As System.Windows.Forms.ColumnHeader
End Class
