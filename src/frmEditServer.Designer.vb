<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditServer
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.chkAuth = New System.Windows.Forms.CheckBox()
        Me.chkSSL = New System.Windows.Forms.CheckBox()
        Me.panelAuth = New System.Windows.Forms.Panel()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.txtAddress = New System.Windows.Forms.TextBox()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.chkStopAtLast = New System.Windows.Forms.CheckBox()
        Me.chkDeleteOnRetrieve = New System.Windows.Forms.CheckBox()
        Me.panelAuth.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(62, 74)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 31)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Address:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(85, 121)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(72, 31)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Port:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(15, 25)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(98, 31)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Username:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(15, 59)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(98, 31)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Password:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(82, 32)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(66, 31)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Title:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'chkAuth
        '
        Me.chkAuth.AutoSize = True
        Me.chkAuth.Location = New System.Drawing.Point(174, 169)
        Me.chkAuth.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkAuth.Name = "chkAuth"
        Me.chkAuth.Size = New System.Drawing.Size(190, 25)
        Me.chkAuth.TabIndex = 4
        Me.chkAuth.Text = "Authorisation Required"
        Me.chkAuth.UseVisualStyleBackColor = True
        '
        'chkSSL
        '
        Me.chkSSL.AutoSize = True
        Me.chkSSL.Location = New System.Drawing.Point(274, 120)
        Me.chkSSL.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkSSL.Name = "chkSSL"
        Me.chkSSL.Size = New System.Drawing.Size(85, 25)
        Me.chkSSL.TabIndex = 3
        Me.chkSSL.Text = "Use SSL"
        Me.chkSSL.UseVisualStyleBackColor = True
        '
        'panelAuth
        '
        Me.panelAuth.Controls.Add(Me.txtPassword)
        Me.panelAuth.Controls.Add(Me.txtUsername)
        Me.panelAuth.Controls.Add(Me.Label3)
        Me.panelAuth.Controls.Add(Me.Label4)
        Me.panelAuth.Location = New System.Drawing.Point(102, 216)
        Me.panelAuth.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.panelAuth.Name = "panelAuth"
        Me.panelAuth.Size = New System.Drawing.Size(378, 104)
        Me.panelAuth.TabIndex = 2
        Me.panelAuth.Visible = False
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(129, 57)
        Me.txtPassword.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(229, 29)
        Me.txtPassword.TabIndex = 6
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(129, 20)
        Me.txtUsername.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(229, 29)
        Me.txtUsername.TabIndex = 5
        '
        'txtTitle
        '
        Me.txtTitle.Location = New System.Drawing.Point(174, 27)
        Me.txtTitle.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Size = New System.Drawing.Size(301, 29)
        Me.txtTitle.TabIndex = 0
        '
        'txtAddress
        '
        Me.txtAddress.Location = New System.Drawing.Point(174, 72)
        Me.txtAddress.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(301, 29)
        Me.txtAddress.TabIndex = 1
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(174, 116)
        Me.txtPort.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(84, 29)
        Me.txtPort.TabIndex = 2
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(13, 457)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(126, 53)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(433, 457)
        Me.cmdOk.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(126, 53)
        Me.cmdOk.TabIndex = 10
        Me.cmdOk.Text = "Ok"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'chkStopAtLast
        '
        Me.chkStopAtLast.BackColor = System.Drawing.Color.Transparent
        Me.chkStopAtLast.Checked = True
        Me.chkStopAtLast.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkStopAtLast.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkStopAtLast.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkStopAtLast.Location = New System.Drawing.Point(120, 341)
        Me.chkStopAtLast.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkStopAtLast.Name = "chkStopAtLast"
        Me.chkStopAtLast.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkStopAtLast.Size = New System.Drawing.Size(355, 33)
        Me.chkStopAtLast.TabIndex = 7
        Me.chkStopAtLast.Text = "This account times out after last message"
        Me.chkStopAtLast.UseVisualStyleBackColor = False
        Me.chkStopAtLast.Visible = False
        '
        'chkDeleteOnRetrieve
        '
        Me.chkDeleteOnRetrieve.BackColor = System.Drawing.Color.Transparent
        Me.chkDeleteOnRetrieve.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkDeleteOnRetrieve.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkDeleteOnRetrieve.Location = New System.Drawing.Point(120, 383)
        Me.chkDeleteOnRetrieve.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkDeleteOnRetrieve.Name = "chkDeleteOnRetrieve"
        Me.chkDeleteOnRetrieve.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDeleteOnRetrieve.Size = New System.Drawing.Size(341, 37)
        Me.chkDeleteOnRetrieve.TabIndex = 8
        Me.chkDeleteOnRetrieve.Text = "Delete Mail from Server when retrieving"
        Me.chkDeleteOnRetrieve.UseVisualStyleBackColor = False
        '
        'frmEditServer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 21.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(573, 526)
        Me.Controls.Add(Me.chkDeleteOnRetrieve)
        Me.Controls.Add(Me.chkStopAtLast)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.panelAuth)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.txtAddress)
        Me.Controls.Add(Me.txtTitle)
        Me.Controls.Add(Me.chkSSL)
        Me.Controls.Add(Me.chkAuth)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.Name = "frmEditServer"
        Me.Text = "Edit Server"
        Me.panelAuth.ResumeLayout(False)
        Me.panelAuth.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents chkAuth As CheckBox
    Friend WithEvents chkSSL As CheckBox
    Friend WithEvents panelAuth As Panel
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents txtUsername As TextBox
    Friend WithEvents txtTitle As TextBox
    Friend WithEvents txtAddress As TextBox
    Friend WithEvents txtPort As TextBox
    Friend WithEvents cmdCancel As Button
    Friend WithEvents cmdOk As Button
    Public WithEvents chkStopAtLast As CheckBox
    Public WithEvents chkDeleteOnRetrieve As CheckBox
End Class
