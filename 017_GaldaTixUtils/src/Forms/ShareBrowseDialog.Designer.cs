namespace GaldaTix.Utils.Forms
{
    partial class ShareBrowseDialog
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.shareListView = new System.Windows.Forms.ListView();
            this.commitChooseButton = new System.Windows.Forms.Button();
            this.cancelChooseButton = new System.Windows.Forms.Button();
            this.nameColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.localPathColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.remarkColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.descriptionLabel = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // shareListView
            // 
            this.shareListView.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.shareListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.nameColumnHeader,
            this.localPathColumnHeader,
            this.remarkColumnHeader});
            this.shareListView.FullRowSelect = true;
            this.shareListView.GridLines = true;
            this.shareListView.Location = new System.Drawing.Point(12, 25);
            this.shareListView.MultiSelect = false;
            this.shareListView.Name = "shareListView";
            this.shareListView.Size = new System.Drawing.Size(470, 280);
            this.shareListView.TabIndex = 1;
            this.shareListView.UseCompatibleStateImageBehavior = false;
            this.shareListView.View = System.Windows.Forms.View.Details;
            this.shareListView.SelectedIndexChanged += new System.EventHandler(this.ShareListViewSelectedIndexChanged);
            // 
            // commitChooseButton
            // 
            this.commitChooseButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.commitChooseButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.commitChooseButton.Location = new System.Drawing.Point(326, 311);
            this.commitChooseButton.Name = "commitChooseButton";
            this.commitChooseButton.Size = new System.Drawing.Size(75, 23);
            this.commitChooseButton.TabIndex = 2;
            this.commitChooseButton.Text = "OK";
            this.commitChooseButton.UseVisualStyleBackColor = true;
            // 
            // cancelChooseButton
            // 
            this.cancelChooseButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cancelChooseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelChooseButton.Location = new System.Drawing.Point(407, 311);
            this.cancelChooseButton.Name = "cancelChooseButton";
            this.cancelChooseButton.Size = new System.Drawing.Size(75, 23);
            this.cancelChooseButton.TabIndex = 2;
            this.cancelChooseButton.Text = "Отмена";
            this.cancelChooseButton.UseVisualStyleBackColor = true;
            // 
            // nameColumnHeader
            // 
            this.nameColumnHeader.Text = "Общая папка";
            this.nameColumnHeader.Width = 150;
            // 
            // localPathColumnHeader
            // 
            this.localPathColumnHeader.Text = "Общий путь";
            this.localPathColumnHeader.Width = 150;
            // 
            // remarkColumnHeader
            // 
            this.remarkColumnHeader.Text = "Комментарий";
            this.remarkColumnHeader.Width = 150;
            // 
            // descriptionLabel
            // 
            this.descriptionLabel.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.descriptionLabel.Location = new System.Drawing.Point(12, 9);
            this.descriptionLabel.Name = "descriptionLabel";
            this.descriptionLabel.Size = new System.Drawing.Size(470, 13);
            this.descriptionLabel.TabIndex = 3;
            this.descriptionLabel.Text = "описание здесь";
            // 
            // ShareBrowseDialog
            // 
            this.AcceptButton = this.commitChooseButton;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cancelChooseButton;
            this.ClientSize = new System.Drawing.Size(494, 346);
            this.Controls.Add(this.descriptionLabel);
            this.Controls.Add(this.cancelChooseButton);
            this.Controls.Add(this.commitChooseButton);
            this.Controls.Add(this.shareListView);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "ShareBrowseDialog";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Обзор общих папок";
            this.Load += new System.EventHandler(this.ShareBrowseDialog_Load);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.ListView shareListView;
        private System.Windows.Forms.Button commitChooseButton;
        private System.Windows.Forms.Button cancelChooseButton;
        private System.Windows.Forms.ColumnHeader nameColumnHeader;
        private System.Windows.Forms.ColumnHeader localPathColumnHeader;
        private System.Windows.Forms.ColumnHeader remarkColumnHeader;
        private System.Windows.Forms.Label descriptionLabel;
    }
}
