<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.bt_importuj = New System.Windows.Forms.Button()
        Me.lv_pozycje = New System.Windows.Forms.ListView()
        Me.ch_symbolPlik = New System.Windows.Forms.ColumnHeader()
        Me.ch_nazwaPlik = New System.Windows.Forms.ColumnHeader()
        Me.ch_symbolTw = New System.Windows.Forms.ColumnHeader()
        Me.ch_nazwaTw = New System.Windows.Forms.ColumnHeader()
        Me.ch_idTw = New System.Windows.Forms.ColumnHeader()
        Me.ofd_plik = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'bt_importuj
        '
        Me.bt_importuj.Enabled = False
        Me.bt_importuj.Location = New System.Drawing.Point(12, 12)
        Me.bt_importuj.Name = "bt_importuj"
        Me.bt_importuj.Size = New System.Drawing.Size(160, 25)
        Me.bt_importuj.TabIndex = 0
        Me.bt_importuj.Text = "&Importuj plik pozycji..."
        Me.bt_importuj.UseVisualStyleBackColor = True
        '
        'lv_pozycje
        '
        Me.lv_pozycje.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lv_pozycje.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ch_symbolPlik, Me.ch_nazwaPlik, Me.ch_symbolTw, Me.ch_nazwaTw, Me.ch_idTw})
        Me.lv_pozycje.FullRowSelect = True
        Me.lv_pozycje.Location = New System.Drawing.Point(12, 43)
        Me.lv_pozycje.Name = "lv_pozycje"
        Me.lv_pozycje.Size = New System.Drawing.Size(760, 396)
        Me.lv_pozycje.TabIndex = 1
        Me.lv_pozycje.View = System.Windows.Forms.View.Details
        '
        'ch_symbolPlik
        '
        Me.ch_symbolPlik.Text = "Symbol w pliku"
        Me.ch_symbolPlik.Width = 110
        '
        'ch_nazwaPlik
        '
        Me.ch_nazwaPlik.Text = "Nazwa w pliku"
        Me.ch_nazwaPlik.Width = 220
        '
        'ch_symbolTw
        '
        Me.ch_symbolTw.Text = "Symbol towaru"
        Me.ch_symbolTw.Width = 110
        '
        'ch_nazwaTw
        '
        Me.ch_nazwaTw.Text = "Nazwa towaru"
        Me.ch_nazwaTw.Width = 220
        '
        'ch_idTw
        '
        Me.ch_idTw.Text = "Id towaru"
        Me.ch_idTw.Width = 80
        '
        'ofd_plik
        '
        Me.ofd_plik.Filter = "Pliki tekstowe|*.txt;*.csv|Wszystkie pliki|*.*"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 451)
        Me.Controls.Add(Me.lv_pozycje)
        Me.Controls.Add(Me.bt_importuj)
        Me.Name = "Form1"
        Me.Text = "Import pozycji towarowych"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents bt_importuj As Button
    Friend WithEvents lv_pozycje As ListView
    Friend WithEvents ch_symbolPlik As ColumnHeader
    Friend WithEvents ch_nazwaPlik As ColumnHeader
    Friend WithEvents ch_symbolTw As ColumnHeader
    Friend WithEvents ch_nazwaTw As ColumnHeader
    Friend WithEvents ch_idTw As ColumnHeader
    Friend WithEvents ofd_plik As OpenFileDialog
End Class
