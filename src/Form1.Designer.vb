<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LstV1 = New System.Windows.Forms.ListView()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ChkVieux = New System.Windows.Forms.CheckBox()
        Me.ChkTous = New System.Windows.Forms.CheckBox()
        Me.BtnOpen = New System.Windows.Forms.Button()
        Me.BtnSend = New System.Windows.Forms.Button()
        Me.BtnDelete = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtExpediteur = New System.Windows.Forms.TextBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LstV1
        '
        Me.LstV1.CheckBoxes = True
        Me.LstV1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstV1.HideSelection = False
        Me.LstV1.Location = New System.Drawing.Point(3, 63)
        Me.LstV1.Name = "LstV1"
        Me.LstV1.Size = New System.Drawing.Size(1030, 577)
        Me.LstV1.TabIndex = 1
        Me.LstV1.UseCompatibleStateImageBehavior = False
        Me.LstV1.View = System.Windows.Forms.View.Details
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.LstV1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupBox1, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 60.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(1036, 643)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.TxtExpediteur)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.ChkVieux)
        Me.GroupBox1.Controls.Add(Me.ChkTous)
        Me.GroupBox1.Controls.Add(Me.BtnOpen)
        Me.GroupBox1.Controls.Add(Me.BtnSend)
        Me.GroupBox1.Controls.Add(Me.BtnDelete)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(1030, 54)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'ChkVieux
        '
        Me.ChkVieux.AutoSize = True
        Me.ChkVieux.Location = New System.Drawing.Point(425, 23)
        Me.ChkVieux.Name = "ChkVieux"
        Me.ChkVieux.Size = New System.Drawing.Size(121, 17)
        Me.ChkVieux.TabIndex = 4
        Me.ChkVieux.Text = "Selection plus 1 ans"
        Me.ChkVieux.UseVisualStyleBackColor = True
        '
        'ChkTous
        '
        Me.ChkTous.AutoSize = True
        Me.ChkTous.Location = New System.Drawing.Point(360, 23)
        Me.ChkTous.Name = "ChkTous"
        Me.ChkTous.Size = New System.Drawing.Size(50, 17)
        Me.ChkTous.TabIndex = 3
        Me.ChkTous.Text = "Tous"
        Me.ChkTous.UseVisualStyleBackColor = True
        '
        'BtnOpen
        '
        Me.BtnOpen.Location = New System.Drawing.Point(257, 19)
        Me.BtnOpen.Name = "BtnOpen"
        Me.BtnOpen.Size = New System.Drawing.Size(75, 23)
        Me.BtnOpen.TabIndex = 2
        Me.BtnOpen.Text = "Ouvrir"
        Me.BtnOpen.UseVisualStyleBackColor = True
        '
        'BtnSend
        '
        Me.BtnSend.Enabled = False
        Me.BtnSend.Location = New System.Drawing.Point(112, 19)
        Me.BtnSend.Name = "BtnSend"
        Me.BtnSend.Size = New System.Drawing.Size(117, 23)
        Me.BtnSend.TabIndex = 1
        Me.BtnSend.Text = "Envoi par Mail"
        Me.BtnSend.UseVisualStyleBackColor = True
        '
        'BtnDelete
        '
        Me.BtnDelete.Location = New System.Drawing.Point(9, 19)
        Me.BtnDelete.Name = "BtnDelete"
        Me.BtnDelete.Size = New System.Drawing.Size(75, 23)
        Me.BtnDelete.TabIndex = 0
        Me.BtnDelete.Text = "Supprimer"
        Me.BtnDelete.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(562, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(79, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Expediteur Mail"
        '
        'TxtExpediteur
        '
        Me.TxtExpediteur.Location = New System.Drawing.Point(647, 23)
        Me.TxtExpediteur.Name = "TxtExpediteur"
        Me.TxtExpediteur.Size = New System.Drawing.Size(323, 20)
        Me.TxtExpediteur.TabIndex = 6
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1036, 643)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "Form1"
        Me.Text = "Gestion fichier de travail ExpoPC"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LstV1 As ListView
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents BtnSend As Button
    Friend WithEvents BtnDelete As Button
    Friend WithEvents BtnOpen As Button
    Friend WithEvents ChkTous As CheckBox
    Friend WithEvents ChkVieux As CheckBox
    Friend WithEvents TxtExpediteur As TextBox
    Friend WithEvents Label1 As Label
End Class
