/*
 * Shows a schedule in a fill-docked view next to a narrow "..." button. The button opens a modal
 * schedule editor that starts from the current schedule. Only an OK result writes the edited
 * schedule back and raises Validated.
 */
using GaldaTix.Utils;
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace GaldaTix.Controls.ScheduleEditor
{
    /// <summary>
    /// Расписание в виде текста (как в ScheduleView) и кнопка, открывающая ScheduleEditor.
    /// После изменения расписания в редакторе вызывается событие Validated.
    /// </summary>
    public class ScheduleControl : UserControl
    {
        private readonly ScheduleView scheduleView;
        private readonly Button editButton;

        public ScheduleControl()
        {
            scheduleView = new ScheduleView { Dock = DockStyle.Fill };
            editButton = new Button { Dock = DockStyle.Right, Width = 30, Text = "..." };
            editButton.Click += EditButtonClick;
            // The button is added last, so docking places it at the right edge first and the
            // fill-docked view takes the remaining width.
            Controls.Add(scheduleView);
            Controls.Add(editButton);
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Schedule Schedule
        {
            get { return scheduleView.Schedule; }
            set { scheduleView.Schedule = value; }
        }

        /// <summary>
        /// Заголовок окна редактора расписания
        /// </summary>
        public string EditorTitle { get; set; }

        private void EditButtonClick(object sender, EventArgs e)
        {
            using (var editor = new ScheduleEditor(Schedule))
            {
                // A null or empty title leaves the editor's own caption unchanged.
                if (!string.IsNullOrEmpty(EditorTitle))
                {
                    editor.Text = EditorTitle;
                }
                if (editor.ShowDialog(this) != DialogResult.OK)
                {
                    return;
                }
                Schedule = editor.Schedule;
            }
            // Raised after the editor is disposed, and only on OK; Cancel or closing the dialog
            // leaves Schedule untouched and raises nothing.
            OnValidated(EventArgs.Empty);
        }
    }
}
