<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TestMainForm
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
        Me.BtnSeisan = New System.Windows.Forms.Button()
        Me.BtnNyukin = New System.Windows.Forms.Button()
        Me.BtnZandaka = New System.Windows.Forms.Button()
        Me.BtnTohyo = New System.Windows.Forms.Button()
        Me.BtnKibetsu = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'BtnSeisan
        '
        Me.BtnSeisan.Font = New System.Drawing.Font("游ゴシック", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BtnSeisan.Location = New System.Drawing.Point(349, 49)
        Me.BtnSeisan.Name = "BtnSeisan"
        Me.BtnSeisan.Size = New System.Drawing.Size(100, 50)
        Me.BtnSeisan.TabIndex = 2448
        Me.BtnSeisan.Text = "精算処理"
        Me.BtnSeisan.UseVisualStyleBackColor = True
        '
        'BtnNyukin
        '
        Me.BtnNyukin.Font = New System.Drawing.Font("游ゴシック", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BtnNyukin.Location = New System.Drawing.Point(243, 49)
        Me.BtnNyukin.Name = "BtnNyukin"
        Me.BtnNyukin.Size = New System.Drawing.Size(100, 50)
        Me.BtnNyukin.TabIndex = 2447
        Me.BtnNyukin.Text = "入金処理"
        Me.BtnNyukin.UseVisualStyleBackColor = True
        '
        'BtnZandaka
        '
        Me.BtnZandaka.Font = New System.Drawing.Font("游ゴシック", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BtnZandaka.Location = New System.Drawing.Point(137, 49)
        Me.BtnZandaka.Name = "BtnZandaka"
        Me.BtnZandaka.Size = New System.Drawing.Size(100, 50)
        Me.BtnZandaka.TabIndex = 2446
        Me.BtnZandaka.Text = "残高照会"
        Me.BtnZandaka.UseVisualStyleBackColor = True
        '
        'BtnTohyo
        '
        Me.BtnTohyo.Font = New System.Drawing.Font("游ゴシック", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BtnTohyo.Location = New System.Drawing.Point(31, 49)
        Me.BtnTohyo.Name = "BtnTohyo"
        Me.BtnTohyo.Size = New System.Drawing.Size(100, 50)
        Me.BtnTohyo.TabIndex = 2445
        Me.BtnTohyo.Text = "投票"
        Me.BtnTohyo.UseVisualStyleBackColor = True
        '
        'BtnKibetsu
        '
        Me.BtnKibetsu.Font = New System.Drawing.Font("游ゴシック", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BtnKibetsu.Location = New System.Drawing.Point(194, 230)
        Me.BtnKibetsu.Name = "BtnKibetsu"
        Me.BtnKibetsu.Size = New System.Drawing.Size(371, 50)
        Me.BtnKibetsu.TabIndex = 2449
        Me.BtnKibetsu.Text = "期別データDL"
        Me.BtnKibetsu.UseVisualStyleBackColor = True
        '
        'TestMainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(738, 343)
        Me.Controls.Add(Me.BtnKibetsu)
        Me.Controls.Add(Me.BtnSeisan)
        Me.Controls.Add(Me.BtnNyukin)
        Me.Controls.Add(Me.BtnZandaka)
        Me.Controls.Add(Me.BtnTohyo)
        Me.Name = "TestMainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "テスト"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BtnSeisan As Button
    Friend WithEvents BtnNyukin As Button
    Friend WithEvents BtnZandaka As Button
    Friend WithEvents BtnTohyo As Button
    Friend WithEvents BtnKibetsu As Button
End Class
