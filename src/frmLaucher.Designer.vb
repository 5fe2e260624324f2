<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLaucher
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLaucher))
        Me.C1StatusBar1 = New C1.Win.C1Ribbon.C1StatusBar()
        Me.pbLaun = New C1.Win.C1Ribbon.RibbonProgressBar()
        Me.btnIniciar = New System.Windows.Forms.Button()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblUltima = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtInfo = New System.Windows.Forms.TextBox()
        Me.bgwDescarga = New System.ComponentModel.BackgroundWorker()
        Me.lblVer = New System.Windows.Forms.Label()
        Me.lblUlA = New System.Windows.Forms.Label()
        Me.btnTarde = New System.Windows.Forms.Button()
        CType(Me.C1StatusBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'C1StatusBar1
        '
        Me.C1StatusBar1.Location = New System.Drawing.Point(0, 332)
        Me.C1StatusBar1.Name = "C1StatusBar1"
        Me.C1StatusBar1.RightPaneItems.Add(Me.pbLaun)
        Me.C1StatusBar1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.C1StatusBar1.Size = New System.Drawing.Size(484, 22)
        Me.C1StatusBar1.ToolTipSettings.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.C1StatusBar1.VisualStyle = C1.Win.C1Ribbon.VisualStyle.Office2007Black
        '
        'pbLaun
        '
        Me.pbLaun.Name = "pbLaun"
        '
        'btnIniciar
        '
        Me.btnIniciar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.btnIniciar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.btnIniciar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnIniciar.Font = New System.Drawing.Font("DejaVu Sans", 7.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnIniciar.ForeColor = System.Drawing.Color.CornflowerBlue
        Me.btnIniciar.Location = New System.Drawing.Point(270, 304)
        Me.btnIniciar.Name = "btnIniciar"
        Me.btnIniciar.Size = New System.Drawing.Size(196, 23)
        Me.btnIniciar.TabIndex = 1
        Me.btnIniciar.Text = "ACTUALIZAR"
        Me.btnIniciar.UseVisualStyleBackColor = True
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Font = New System.Drawing.Font("Segoe UI Semibold", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.ForeColor = System.Drawing.Color.Black
        Me.lblVersion.Location = New System.Drawing.Point(22, 20)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(70, 23)
        Me.lblVersion.TabIndex = 4
        Me.lblVersion.Text = "Versión:"
        '
        'lblUltima
        '
        Me.lblUltima.AutoSize = True
        Me.lblUltima.Font = New System.Drawing.Font("Segoe UI Semibold", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUltima.ForeColor = System.Drawing.Color.Black
        Me.lblUltima.Location = New System.Drawing.Point(22, 53)
        Me.lblUltima.Name = "lblUltima"
        Me.lblUltima.Size = New System.Drawing.Size(168, 23)
        Me.lblUltima.TabIndex = 5
        Me.lblUltima.Text = "Última actualización:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI Semibold", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(22, 110)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(107, 23)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Información:"
        '
        'txtInfo
        '
        Me.txtInfo.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtInfo.Font = New System.Drawing.Font("Segoe UI Semibold", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtInfo.ForeColor = System.Drawing.Color.Gray
        Me.txtInfo.Location = New System.Drawing.Point(26, 136)
        Me.txtInfo.Multiline = True
        Me.txtInfo.Name = "txtInfo"
        Me.txtInfo.Size = New System.Drawing.Size(217, 91)
        Me.txtInfo.TabIndex = 7
        '
        'bgwDescarga
        '
        '
        'lblVer
        '
        Me.lblVer.AutoSize = True
        Me.lblVer.Font = New System.Drawing.Font("Segoe UI Semibold", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVer.ForeColor = System.Drawing.Color.Gray
        Me.lblVer.Location = New System.Drawing.Point(83, 20)
        Me.lblVer.Name = "lblVer"
        Me.lblVer.Size = New System.Drawing.Size(0, 23)
        Me.lblVer.TabIndex = 9
        '
        'lblUlA
        '
        Me.lblUlA.AutoSize = True
        Me.lblUlA.Font = New System.Drawing.Font("Segoe UI Semibold", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUlA.ForeColor = System.Drawing.Color.Gray
        Me.lblUlA.Location = New System.Drawing.Point(22, 76)
        Me.lblUlA.Name = "lblUlA"
        Me.lblUlA.Size = New System.Drawing.Size(0, 23)
        Me.lblUlA.TabIndex = 10
        '
        'btnTarde
        '
        Me.btnTarde.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.btnTarde.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.btnTarde.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTarde.Font = New System.Drawing.Font("DejaVu Sans", 7.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTarde.ForeColor = System.Drawing.Color.CornflowerBlue
        Me.btnTarde.Location = New System.Drawing.Point(12, 304)
        Me.btnTarde.Name = "btnTarde"
        Me.btnTarde.Size = New System.Drawing.Size(196, 23)
        Me.btnTarde.TabIndex = 14
        Me.btnTarde.Text = "DESCARGAR MAS TARDE"
        Me.btnTarde.UseVisualStyleBackColor = True
        '
        'frmLaucher
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(484, 354)
        Me.Controls.Add(Me.btnTarde)
        Me.Controls.Add(Me.lblUlA)
        Me.Controls.Add(Me.lblVer)
        Me.Controls.Add(Me.txtInfo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblUltima)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.btnIniciar)
        Me.Controls.Add(Me.C1StatusBar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.Name = "frmLaucher"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ANT Launcher"
        CType(Me.C1StatusBar1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents C1StatusBar1 As C1.Win.C1Ribbon.C1StatusBar
    Friend WithEvents btnIniciar As System.Windows.Forms.Button
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblUltima As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents bgwDescarga As System.ComponentModel.BackgroundWorker
    Friend WithEvents pbLaun As C1.Win.C1Ribbon.RibbonProgressBar
    Friend WithEvents lblVer As System.Windows.Forms.Label
    Friend WithEvents lblUlA As System.Windows.Forms.Label
    Friend WithEvents btnTarde As System.Windows.Forms.Button
    Friend WithEvents txtInfo As System.Windows.Forms.TextBox

End Class
