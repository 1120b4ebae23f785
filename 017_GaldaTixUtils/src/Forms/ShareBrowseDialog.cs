/*
 * Lists the shared folders of one computer and lets the user pick one. On Load, LoadNetShares
 * enumerates the shares of computerName, raises FilterShare for each so a handler can drop it,
 * adds the rest with the NetShare in each item's Tag, and preselects the one whose name matches
 * selectedShare ignoring case. While loading, inControlUpdate makes the selection handler ignore
 * changes; afterwards each selection change copies the chosen name into selectedShare, which
 * SelectedShareName reads back.
 */
using System;
using System.Windows.Forms;
using GaldaTix.Utils.Net;

namespace GaldaTix.Utils.Forms
{
    /// <summary>
    /// Диалоговое окно выбора общих папок компьютера.
    /// </summary>
    public partial class ShareBrowseDialog : Form
    {
        #region Constants and Fields

        /// <summary>
        /// Двойной слеш
        /// </summary>
        private const string DoubleSlash = "\\\\";

        // имя компьютера, с которым работает
        private string computerName;

	// признак инициализации контрола
        private bool inControlUpdate;

	// событие регистрируется для фильтрации общих папок.
        private static readonly object EventFilterShare = new object();

	// имя общей папки.
        private string selectedShare = String.Empty;
        #endregion

        #region Initialize

        /// <summary>
        /// Создает экземпляр класса <see cref="ShareBrowseDialog"/>
        /// </summary>
        public ShareBrowseDialog()
        {
            InitializeComponent();
            // The field is set directly, so until ComputerName is assigned it holds the bare
            // machine name without leading backslashes.
            computerName = Environment.MachineName;
            Description = String.Empty;
        }
        
        #endregion        

        #region Properties

        /// <summary>
        /// Имя узла, общие папки которого перечисляются
        /// </summary>
        public string ComputerName
        {
            get { return computerName; }
            set
            {
                string computerName = (String.IsNullOrEmpty(value)) ? Environment.MachineName : value;
                // Adds the UNC prefix only when missing: "srv" becomes "\\srv" and "\\srv" stays
                // as is; null or empty first becomes the local machine name.
                this.computerName = (computerName.StartsWith(DoubleSlash)) ? computerName : DoubleSlash + computerName;
            }
        }

        /// <summary>
        /// Имя выбранной общей папки
        /// </summary>
        public string SelectedShareName
        {
            get { return selectedShare; }
            set { selectedShare = value ?? String.Empty; }
        }

        /// <summary>
        /// Выбранная сетевая папка диалогом 
        /// </summary>
        public NetShare SelectedShare
        {
            get
            {
                if (shareListView.SelectedItems.Count == 0)
                {
                    return null;
                }

                return (NetShare)shareListView.SelectedItems[0].Tag;
            }
        }

        /// <summary>
        /// Описание диалогового окна
        /// </summary>
        public string Description
        {
            get { return descriptionLabel.Text; }
            set
            {
                // An empty or null description hides the label instead of showing a blank line.
                if (string.IsNullOrEmpty(value))
                {
                    descriptionLabel.Text = string.Empty;
                    descriptionLabel.Visible = false;
                    return;
                }
                descriptionLabel.Text = value;
                descriptionLabel.Visible = true;
            }
        }
        #endregion

        #region Events

        /// <summary>
        /// Отфильтровывает конкретную общую папку
        /// для того, чтобы получить, управляющий объект может определить
        /// будет ли общая папка включена в список.
        /// </summary>
        public event EventHandler<ShareBrowseDialogEventArgs> FilterShare
        {
            // Handlers live in the component's Events list under the static key, so subscribers
            // are combined per dialog instance.
            add { Events.AddHandler(EventFilterShare, value); }
            remove { Events.RemoveHandler(EventFilterShare, value); }
        }

        protected virtual void OnFilterShare(ShareBrowseDialogEventArgs e)
        {
            // The list holds a combined delegate, so every subscriber sees the same args object
            // and a later one can read or override an earlier ExcludeShare.
            EventHandler<ShareBrowseDialogEventArgs> handler = (EventHandler<ShareBrowseDialogEventArgs>)Events[EventFilterShare];
            if (handler != null)
            {
                handler(this, e);
            }
        }
        #endregion

        #region Methods

        #region Private

        private void ShareBrowseDialog_Load(object sender, EventArgs e)
        {
            // Set around loading so that selection changes raised by clearing or preselecting
            // items do not overwrite selectedShare.
            inControlUpdate = true;
            LoadNetShares();
            inControlUpdate = false;
        }        
        
        private void LoadNetShares()
        {
            // BeginUpdate stops redrawing while items are added; the finally block ends it even
            // when enumeration throws.
            shareListView.BeginUpdate();
            try
            {
		// очистка списка.
                shareListView.Items.Clear();

		// перечисление
                var netShares = NetShareCollection.EnumerateShares(computerName);
                ListViewItem selectedShareItem = null;
                foreach (NetShare share in netShares)
                {
                    // создание события фильтрации папки.
                    var e = new ShareBrowseDialogEventArgs(share);
                    OnFilterShare(e);

                    // проверка на исключение
                    if (e.ExcludeShare)
                    {
                        continue;
                    }

                    var item = shareListView.Items.Add(new ListViewItem(new string[] { share.Name, share.LocalPath, share.Remark }));
                    item.Tag = share;
                    // Case-insensitive match, e.g. a stored "Docs" selects a share named "DOCS";
                    // if several match, the last one added wins.
                    if (String.Compare(share.Name, selectedShare, true) == 0)
                    {
                        // запоминается элемент для выбора
                        selectedShareItem = item;
                    }
                }

                if (selectedShareItem != null)
                {
                    selectedShareItem.Selected = true;
                }
            }
            catch (Exception ex)
            {
                // Enumeration failures are shown in a message box captioned with the product name,
                // leaving any items added before the error in the list.
                this.ErrorBox("Ошибка получения списка общих папок", ex);
            }
            finally
            {
                shareListView.EndUpdate();
            }
        }

        private void ShareListViewSelectedIndexChanged(object sender, EventArgs e)
        {
            // Ignored while LoadNetShares runs, so the name given before showing the dialog
            // survives loading.
            if (inControlUpdate)
            {
                return;
            }

            if (shareListView.SelectedItems.Count == 0)
            {
                // Deselecting clears the name, so SelectedShareName is empty when the dialog
                // closes with nothing chosen.
                selectedShare = String.Empty;
                return;
            }

            NetShare selected = (NetShare)shareListView.SelectedItems[0].Tag;
            selectedShare = selected.Name;
        }
        #endregion

        #endregion
    }
}
