Partial Class CodeEntryControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        UnhookKeyPress(disposing)
        If disposing Then
            If Not (Me.components Is Nothing) Then
                Me.components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Entry1 As System.Windows.Forms.TextBox
    Friend WithEvents Entry2 As System.Windows.Forms.TextBox
    Friend WithEvents Entry3 As System.Windows.Forms.TextBox
    Friend WithEvents Entry4 As System.Windows.Forms.TextBox
    Friend WithEvents Entry5 As System.Windows.Forms.TextBox
    Friend WithEvents Entry6 As System.Windows.Forms.TextBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Entry1 = New System.Windows.Forms.TextBox
        Me.Entry2 = New System.Windows.Forms.TextBox
        Me.Entry3 = New System.Windows.Forms.TextBox
        Me.Entry4 = New System.Windows.Forms.TextBox
        Me.Entry5 = New System.Windows.Forms.TextBox
        Me.Entry6 = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'Entry1
        '
        Me.Entry1.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Entry1.Location = New System.Drawing.Point(56, 0)
        Me.Entry1.MaxLength = 5
        Me.Entry1.Name = "txtEntry1"
        Me.Entry1.Size = New System.Drawing.Size(40, 20)
        Me.Entry1.TabIndex = 0
        Me.Entry1.Text = ""
        '
        'Entry2
        '
        Me.Entry2.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Entry2.MaxLength = 5
        Me.Entry2.Name = "txtEntry2"
        Me.Entry2.Size = New System.Drawing.Size(48, 20)
        Me.Entry2.TabIndex = 1
        Me.Entry2.Text = ""
        '
        'Entry3
        '
        Me.Entry3.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Entry3.Location = New System.Drawing.Point(104, 0)
        Me.Entry3.MaxLength = 5
        Me.Entry3.Name = "txtEntry3"
        Me.Entry3.Size = New System.Drawing.Size(40, 20)
        Me.Entry3.TabIndex = 2
        Me.Entry3.Text = ""
        '
        'Entry4
        '
        Me.Entry4.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Entry4.Location = New System.Drawing.Point(152, 0)
        Me.Entry4.MaxLength = 5
        Me.Entry4.Name = "txtEntry4"
        Me.Entry4.Size = New System.Drawing.Size(48, 20)
        Me.Entry4.TabIndex = 3
        Me.Entry4.Text = ""
        '
        'Entry5
        '
        Me.Entry5.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Entry5.Location = New System.Drawing.Point(208, 0)
        Me.Entry5.MaxLength = 5
        Me.Entry5.Name = "txtEntry5"
        Me.Entry5.Size = New System.Drawing.Size(48, 20)
        Me.Entry5.TabIndex = 4
        Me.Entry5.Text = ""
        '
        'Entry6
        '
        Me.Entry6.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.Entry6.Location = New System.Drawing.Point(264, 0)
        Me.Entry6.MaxLength = 5
        Me.Entry6.Name = "txtEntry6"
        Me.Entry6.Size = New System.Drawing.Size(48, 20)
        Me.Entry6.TabIndex = 5
        Me.Entry6.Text = ""
        '
        'CodeEntryControl
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Entry6, Me.Entry5, Me.Entry4, Me.Entry3, Me.Entry2, Me.Entry1})
        Me.Name = "CodeEntryControl"
        Me.Size = New System.Drawing.Size(320, 24)
        Me.ResumeLayout(False)

    End Sub

End Class
