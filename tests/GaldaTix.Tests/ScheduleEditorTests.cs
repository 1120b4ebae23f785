/*
 * Drives the schedule control's modal editor from a WinForms timer. Clicking the control's button
 * opens the editor and blocks in its message loop, where the timer's ticks fill the fields, press
 * OK and answer the save question with Yes. After the dialog closes, the test checks the editor's
 * title, the single Validated event, and the schedule and text the control now shows.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using GaldaTix.Controls.ScheduleEditor;
using GaldaTix.Utils;
using Xunit;

namespace GaldaTix.Tests
{
    [Collection("WinForms")]
    public class ScheduleEditorTests
    {
        [Fact]
        public void ScheduleEditedThroughControlIsReadBack()
        {
            using (var form = new Form())
            {
                var control = new ScheduleControl { EditorTitle = "Расписание обмена" };
                form.Controls.Add(control);
                form.Show();
                control.Schedule = Schedule.Parse("[08:00;20:00],00:30,031");
                var validated = 0;
                // The handler is added after the schedule is set in code, so only the change
                // committed from the editor is counted.
                control.Validated += (s, e) => validated++;
                string editorTitle = null;

                // Редактор модальный: его поля заполняет таймер из цикла сообщений ShowDialog,
                // он же отвечает "Да" на вопрос о сохранении.
                var editing = false;
                Exception failure = null;
                var timer = new Timer { Interval = 50 };
                // Ticks run on the UI thread inside ShowDialog's loop. The editing flag fills the
                // editor only on the first tick that finds it; later ticks only look for the
                // question box. A failure is stored and the editor closed, so PerformClick returns
                // instead of hanging.
                timer.Tick += (s, e) =>
                {
                    var forms = Application.OpenForms.Cast<Form>().ToList();
                    // The message box is found by its runtime type name.
                    var question = forms.FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
                    if (question != null)
                    {
                        question.DialogResult = DialogResult.Yes;
                        return;
                    }
                    var editor = forms.OfType<ScheduleEditor>().FirstOrDefault();
                    if (editor == null || editing)
                        return;
                    editing = true;
                    try
                    {
                        editorTitle = editor.Text;
                        Find<RadioButton>(editor, "onceAMonthRadioButton").Checked = true;
                        Find<NumericUpDown>(editor, "dayOfMonthUpDown").Value = 15;
                        Find<RadioButton>(editor, "onceInDayRadioButton").Checked = true;
                        Find<NumericUpDown>(editor, "onceHourNumericUpDown").Value = 10;
                        Find<NumericUpDown>(editor, "onceMinutesNumericUpDown").Value = 15;
                        // Нажатие - после выхода из Tick: на время Tick таймер Mono не срабатывает.
                        editor.BeginInvoke((Action)Find<Button>(editor, "okButton").PerformClick);
                    }
                    catch (Exception ex)
                    {
                        failure = ex;
                        editor.Close();
                    }
                };
                timer.Start();
                // Returns only after the editor has closed.
                control.Controls.OfType<Button>().Single().PerformClick();
                timer.Stop();
                Assert.Null(failure);

                Assert.Equal("Расписание обмена", editorTitle);
                Assert.Equal(1, validated);
                // The editor's choices read back as monthly on day 15, once a day at 10:15, and
                // the view shows the same description.
                Assert.True(control.Schedule.IsMonthly && control.Schedule.IsOnceInDay);
                Assert.Equal(15, control.Schedule.DayOfMonth);
                Assert.Equal(new ScheduleTime(10, 15), control.Schedule.Period);
                Assert.Equal("Каждый месяц 15 числа, в 10:15", control.Schedule.ToTextDescription());
                Assert.Equal(control.Schedule.ToTextDescription(), control.Controls.OfType<ScheduleView>().Single().Text);
            }
        }

        /// <summary>
        /// Searches the whole child tree; Single throws if the name is missing or found more than
        /// once.
        /// </summary>
        private static T Find<T>(Control parent, string name) where T : Control
        {
            return (T)parent.Controls.Find(name, true).Single();
        }
    }
}
