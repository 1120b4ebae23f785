<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MarketExchangeImportSchemaForm
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.AddSchemaButton = New System.Windows.Forms.Button()
        Me.DeleteSchemaButton = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.ExchangeSchemasListBox = New System.Windows.Forms.ListBox()
        Me.dateIntervalLabel = New System.Windows.Forms.Label()
        Me.dateIntervalComboBox = New System.Windows.Forms.ComboBox()
        Me.SchemaTypeTextBox = New System.Windows.Forms.TextBox()
        Me.FilterEditButton = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SchemaNameTextBox = New System.Windows.Forms.TextBox()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'AddSchemaButton
        '
        Me.AddSchemaButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.AddSchemaButton.Location = New System.Drawing.Point(161, 482)
        Me.AddSchemaButton.Name = "AddSchemaButton"
        Me.AddSchemaButton.Size = New System.Drawing.Size(154, 23)
        Me.AddSchemaButton.TabIndex = 1
        Me.AddSchemaButton.Text = "Добавить схему импорта"
        Me.AddSchemaButton.UseVisualStyleBackColor = True
        '
        'DeleteSchemaButton
        '
        Me.DeleteSchemaButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.DeleteSchemaButton.Enabled = False
        Me.DeleteSchemaButton.Location = New System.Drawing.Point(12, 482)
        Me.DeleteSchemaButton.Name = "DeleteSchemaButton"
        Me.DeleteSchemaButton.Size = New System.Drawing.Size(75, 23)
        Me.DeleteSchemaButton.TabIndex = 4
        Me.DeleteSchemaButton.Text = "Удалить"
        Me.DeleteSchemaButton.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button1.Location = New System.Drawing.Point(557, 482)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 29
        Me.Button1.Text = "Выбрать"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.Location = New System.Drawing.Point(12, 12)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.ExchangeSchemasListBox)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.DescriptionLabel)
        Me.SplitContainer1.Panel2.Controls.Add(Me.dateIntervalLabel)
        Me.SplitContainer1.Panel2.Controls.Add(Me.dateIntervalComboBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.SchemaTypeTextBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.FilterEditButton)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label2)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.SchemaNameTextBox)
        Me.SplitContainer1.Size = New System.Drawing.Size(620, 464)
        Me.SplitContainer1.SplitterDistance = 308
        Me.SplitContainer1.SplitterWidth = 6
        Me.SplitContainer1.TabIndex = 34
        '
        'ExchangeSchemasListBox
        '
        Me.ExchangeSchemasListBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExchangeSchemasListBox.FormattingEnabled = True
        Me.ExchangeSchemasListBox.Location = New System.Drawing.Point(3, 3)
        Me.ExchangeSchemasListBox.Name = "ExchangeSchemasListBox"
        Me.ExchangeSchemasListBox.Size = New System.Drawing.Size(302, 459)
        Me.ExchangeSchemasListBox.TabIndex = 1
        '
        'dateIntervalLabel
        '
        Me.dateIntervalLabel.AutoSize = True
        Me.dateIntervalLabel.Location = New System.Drawing.Point(7, 139)
        Me.dateIntervalLabel.Name = "dateIntervalLabel"
        Me.dateIntervalLabel.Size = New System.Drawing.Size(76, 13)
        Me.dateIntervalLabel.TabIndex = 49
        Me.dateIntervalLabel.Text = "Интервал дат"
        Me.dateIntervalLabel.Visible = False
        '
        'dateIntervalComboBox
        '
        Me.dateIntervalComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.dateIntervalComboBox.FormattingEnabled = True
        Me.dateIntervalComboBox.Location = New System.Drawing.Point(130, 136)
        Me.dateIntervalComboBox.Name = "dateIntervalComboBox"
        Me.dateIntervalComboBox.Size = New System.Drawing.Size(168, 21)
        Me.dateIntervalComboBox.TabIndex = 48
        Me.dateIntervalComboBox.Visible = False
        '
        'SchemaTypeTextBox
        '
        Me.SchemaTypeTextBox.Location = New System.Drawing.Point(35, 44)
        Me.SchemaTypeTextBox.Name = "SchemaTypeTextBox"
        Me.SchemaTypeTextBox.ReadOnly = True
        Me.SchemaTypeTextBox.Size = New System.Drawing.Size(259, 20)
        Me.SchemaTypeTextBox.TabIndex = 39
        '
        'FilterEditButton
        '
        Me.FilterEditButton.BackColor = System.Drawing.SystemColors.Control
        Me.FilterEditButton.BackgroundImage = My.Resources.Resources.Фильтр22х22
        Me.FilterEditButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.FilterEditButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.FilterEditButton.Location = New System.Drawing.Point(3, 95)
        Me.FilterEditButton.Name = "FilterEditButton"
        Me.FilterEditButton.Size = New System.Drawing.Size(71, 35)
        Me.FilterEditButton.TabIndex = 38
        Me.FilterEditButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.FilterEditButton.UseVisualStyleBackColor = True
        Me.FilterEditButton.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 13)
        Me.Label2.TabIndex = 37
        Me.Label2.Text = "Тип"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 1)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 13)
        Me.Label1.TabIndex = 35
        Me.Label1.Text = "Наименование"
        '
        'SchemaNameTextBox
        '
        Me.SchemaNameTextBox.Location = New System.Drawing.Point(3, 18)
        Me.SchemaNameTextBox.Name = "SchemaNameTextBox"
        Me.SchemaNameTextBox.Size = New System.Drawing.Size(291, 20)
        Me.SchemaNameTextBox.TabIndex = 34
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DescriptionLabel.Location = New System.Drawing.Point(7, 168)
        Me.DescriptionLabel.Name = "DescriptionLabel"
        Me.DescriptionLabel.Size = New System.Drawing.Size(291, 251)
        Me.DescriptionLabel.TabIndex = 50
        Me.DescriptionLabel.Text = "Описание"
        Me.DescriptionLabel.Visible = False
        '
        'MarketExchangeImportSchemaForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(644, 517)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.DeleteSchemaButton)
        Me.Controls.Add(Me.AddSchemaButton)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "MarketExchangeImportSchemaForm"
        Me.Text = "Схемы импорта"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AddSchemaButton As System.Windows.Forms.Button
    Friend WithEvents DeleteSchemaButton As System.Windows.Forms.Button
    Friend WithEvents NameField As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TableField As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents ExchangeSchemasListBox As System.Windows.Forms.ListBox
    Friend WithEvents FilterEditButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SchemaNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SchemaTypeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents dateIntervalLabel As System.Windows.Forms.Label
    Friend WithEvents dateIntervalComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label

End Class
