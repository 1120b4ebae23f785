/*
 * A Windows Forms label that displays a text description of its assigned schedule, refreshing that
 * text whenever a different schedule is set.
 */
using GaldaTix.Utils;
using System.Windows.Forms;

namespace GaldaTix.Controls.ScheduleEditor
{
    public class ScheduleView : Label
    {
        private Schedule schedule;

        public Schedule Schedule
        {
            get { return schedule; }
            set 
            {
                // Reassigning the same schedule reference leaves the current text untouched.
                if (value == schedule)
                    return;
                schedule = value;
                UpdateText();
            }
        }

        private void UpdateText()
        {
            this.Text = Schedule.ToTextDescription();
        }
    }
}
