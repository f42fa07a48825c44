<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettei
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSettei))
        Me.cmdRef = New System.Windows.Forms.Button()
        Me.lblDataDyna = New System.Windows.Forms.Label()
        Me.txtDataDyna = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCan = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.lblURL = New System.Windows.Forms.Label()
        Me.txtURL = New System.Windows.Forms.TextBox()
        Me.cmdCHK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdRef
        '
        Me.cmdRef.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.cmdRef.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.cmdRef.Location = New System.Drawing.Point(607, 16)
        Me.cmdRef.Margin = New System.Windows.Forms.Padding(6, 5, 6, 5)
        Me.cmdRef.Name = "cmdRef"
        Me.cmdRef.Size = New System.Drawing.Size(53, 24)
        Me.cmdRef.TabIndex = 4
        Me.cmdRef.TabStop = False
        Me.cmdRef.Text = "参照"
        Me.cmdRef.UseVisualStyleBackColor = True
        '
        'lblDataDyna
        '
        Me.lblDataDyna.AutoSize = True
        Me.lblDataDyna.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblDataDyna.Location = New System.Drawing.Point(18, 23)
        Me.lblDataDyna.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblDataDyna.Name = "lblDataDyna"
        Me.lblDataDyna.Size = New System.Drawing.Size(205, 15)
        Me.lblDataDyna.TabIndex = 16
        Me.lblDataDyna.Text = "ダイナクライアントファイルの指定"
        '
        'txtDataDyna
        '
        Me.txtDataDyna.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDataDyna.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtDataDyna.Location = New System.Drawing.Point(18, 43)
        Me.txtDataDyna.Margin = New System.Windows.Forms.Padding(6, 5, 6, 5)
        Me.txtDataDyna.Name = "txtDataDyna"
        Me.txtDataDyna.Size = New System.Drawing.Size(642, 22)
        Me.txtDataDyna.TabIndex = 0
        '
        'btnSave
        '
        Me.btnSave.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnSave.Location = New System.Drawing.Point(203, 145)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 31)
        Me.btnSave.TabIndex = 2
        Me.btnSave.Text = "設定"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCan
        '
        Me.btnCan.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnCan.Location = New System.Drawing.Point(372, 145)
        Me.btnCan.Name = "btnCan"
        Me.btnCan.Size = New System.Drawing.Size(98, 31)
        Me.btnCan.TabIndex = 3
        Me.btnCan.Text = "キャンセル"
        Me.btnCan.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'lblURL
        '
        Me.lblURL.AutoSize = True
        Me.lblURL.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblURL.Location = New System.Drawing.Point(18, 81)
        Me.lblURL.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblURL.Name = "lblURL"
        Me.lblURL.Size = New System.Drawing.Size(37, 15)
        Me.lblURL.TabIndex = 21
        Me.lblURL.Text = "URL"
        '
        'txtURL
        '
        Me.txtURL.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtURL.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtURL.Location = New System.Drawing.Point(18, 101)
        Me.txtURL.Margin = New System.Windows.Forms.Padding(6, 5, 6, 5)
        Me.txtURL.Name = "txtURL"
        Me.txtURL.Size = New System.Drawing.Size(642, 22)
        Me.txtURL.TabIndex = 1
        '
        'cmdCHK
        '
        Me.cmdCHK.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.cmdCHK.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.cmdCHK.Location = New System.Drawing.Point(607, 75)
        Me.cmdCHK.Margin = New System.Windows.Forms.Padding(6, 5, 6, 5)
        Me.cmdCHK.Name = "cmdCHK"
        Me.cmdCHK.Size = New System.Drawing.Size(53, 24)
        Me.cmdCHK.TabIndex = 5
        Me.cmdCHK.TabStop = False
        Me.cmdCHK.Text = "確認"
        Me.cmdCHK.UseVisualStyleBackColor = True
        '
        'frmSettei
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(673, 203)
        Me.Controls.Add(Me.cmdCHK)
        Me.Controls.Add(Me.lblURL)
        Me.Controls.Add(Me.txtURL)
        Me.Controls.Add(Me.btnCan)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.cmdRef)
        Me.Controls.Add(Me.lblDataDyna)
        Me.Controls.Add(Me.txtDataDyna)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmSettei"
        Me.Text = "クライアントファイル指定"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdRef As System.Windows.Forms.Button
    Friend WithEvents lblDataDyna As System.Windows.Forms.Label
    Friend WithEvents txtDataDyna As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCan As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblURL As System.Windows.Forms.Label
    Friend WithEvents txtURL As System.Windows.Forms.TextBox
    Friend WithEvents cmdCHK As System.Windows.Forms.Button
End Class
