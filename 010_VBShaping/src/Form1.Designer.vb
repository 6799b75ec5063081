Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
	Friend WithEvents txtResults As System.Windows.Forms.TextBox
	Friend WithEvents butParameter As System.Windows.Forms.Button
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.OleDbConnection1 = New System.Data.OleDb.OleDbConnection()
        Me.butSimple = New System.Windows.Forms.Button()
        Me.butAggregate = New System.Windows.Forms.Button()
        Me.butParameter = New System.Windows.Forms.Button()
        Me.txtResults = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'OleDbConnection1
        '
        Me.OleDbConnection1.ConnectionString = "Provider=MSDataShape;Data Provider=SQLOLEDB;Integrated Security=SSPI;Persist Sec" & _
            "urity Info=True;Initial Catalog=Northwind;Data Source=dbserver.example;"
        '
        'butSimple
        '
        Me.butSimple.Location = New System.Drawing.Point(32, 8)
        Me.butSimple.Name = "butSimple"
        Me.butSimple.Size = New System.Drawing.Size(88, 23)
        Me.butSimple.TabIndex = 0
        Me.butSimple.Text = "Simple Shape"
        '
        'butAggregate
        '
        Me.butAggregate.Location = New System.Drawing.Point(248, 8)
        Me.butAggregate.Name = "butAggregate"
        Me.butAggregate.Size = New System.Drawing.Size(112, 23)
        Me.butAggregate.TabIndex = 1
        Me.butAggregate.Text = "Aggregate Shape"
        '
        'butParameter
        '
        Me.butParameter.Location = New System.Drawing.Point(504, 8)
        Me.butParameter.Name = "butParameter"
        Me.butParameter.Size = New System.Drawing.Size(120, 23)
        Me.butParameter.TabIndex = 2
        Me.butParameter.Text = "Parameter Shape"
        '
        'txtResults
        '
        Me.txtResults.Location = New System.Drawing.Point(24, 40)
        Me.txtResults.Multiline = True
        Me.txtResults.Name = "txtResults"
        Me.txtResults.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResults.Size = New System.Drawing.Size(720, 240)
        Me.txtResults.TabIndex = 3
        Me.txtResults.Text = ""
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(752, 381)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.txtResults, Me.butParameter, Me.butAggregate, Me.butSimple})
        Me.Name = "Form1"
        Me.Text = "Shaping Examples"
        Me.ResumeLayout(False)

    End Sub

	Friend WithEvents OleDbConnection1 As System.Data.OleDb.OleDbConnection
	Friend WithEvents butSimple As System.Windows.Forms.Button
	Friend WithEvents butAggregate As System.Windows.Forms.Button
End Class
