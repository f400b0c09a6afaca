Partial Class FormDummy
    Inherits System.Windows.Forms.Form

    'Form はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents AxFiScn1 As AxFiScnLib.AxFiScn
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormDummy))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.AxFiScn1 = New AxFiScnLib.AxFiScn
        CType(Me.AxFiScn1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxFiScn1
        '
        Me.AxFiScn1.Enabled = True
        Me.AxFiScn1.Location = New System.Drawing.Point(70, 12)
        Me.AxFiScn1.Name = "AxFiScn1"
        Me.AxFiScn1.OcxState = CType(resources.GetObject("AxFiScn1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxFiScn1.Size = New System.Drawing.Size(48, 48)
        Me.AxFiScn1.TabIndex = 0
        '
        'FormDummy
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(194, 86)
        Me.ControlBox = False
        Me.Controls.Add(Me.AxFiScn1)
        Me.Enabled = False
        Me.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormDummy"
        Me.ShowInTaskbar = False
        Me.Text = "fi-5000N sample program"
        CType(Me.AxFiScn1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
