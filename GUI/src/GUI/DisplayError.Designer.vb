Namespace GUI
Partial Class DisplayError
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
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LblWhereErrorOccured As System.Windows.Forms.Label
    Friend WithEvents LblDetailedErrorMsg As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Button1 = New System.Windows.Forms.Button
        Me.LblWhereErrorOccured = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.LblDetailedErrorMsg = New System.Windows.Forms.Label
        Me.Button2 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.SkyBlue
        Me.Button1.Location = New System.Drawing.Point(88, 304)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(72, 48)
        Me.Button1.TabIndex = 27
        Me.Button1.Text = "OK"
        '
        'LblWhereErrorOccured
        '
        Me.LblWhereErrorOccured.BackColor = System.Drawing.Color.Transparent
        Me.LblWhereErrorOccured.Location = New System.Drawing.Point(24, 64)
        Me.LblWhereErrorOccured.Name = "LblWhereErrorOccured"
        Me.LblWhereErrorOccured.Size = New System.Drawing.Size(368, 48)
        Me.LblWhereErrorOccured.TabIndex = 28
        Me.LblWhereErrorOccured.Text = "where the error Occured appears here"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.Label2.Location = New System.Drawing.Point(0, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(408, 24)
        Me.Label2.TabIndex = 29
        Me.Label2.Text = "System Error"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(16, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(248, 16)
        Me.Label1.TabIndex = 30
        Me.Label1.Text = "Error occured here:"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(16, 112)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(248, 16)
        Me.Label3.TabIndex = 31
        Me.Label3.Text = "Detailed error message:"
        '
        'LblDetailedErrorMsg
        '
        Me.LblDetailedErrorMsg.BackColor = System.Drawing.Color.Transparent
        Me.LblDetailedErrorMsg.Location = New System.Drawing.Point(24, 128)
        Me.LblDetailedErrorMsg.Name = "LblDetailedErrorMsg"
        Me.LblDetailedErrorMsg.Size = New System.Drawing.Size(368, 168)
        Me.LblDetailedErrorMsg.TabIndex = 32
        Me.LblDetailedErrorMsg.Text = "detailed error message appears here"
        '
        'Button2
        '
        Me.Button2.BackColor = System.Drawing.Color.SkyBlue
        Me.Button2.Location = New System.Drawing.Point(240, 304)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(72, 48)
        Me.Button2.TabIndex = 34
        Me.Button2.Text = "Quit Application"
        '
        'DisplayError
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(410, 448)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.LblDetailedErrorMsg)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.LblWhereErrorOccured)
        Me.Controls.Add(Me.Button1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DisplayError"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "System Error"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
