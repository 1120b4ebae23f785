/*
 * A form that lets the user edit a Schedule through radio buttons, weekday check boxes and
 * hour/minute spinners, and previews the result in a ScheduleView. The Load handler copies the
 * schedule passed to the constructor into the controls. After that, every control event goes
 * through UpdateSchedule, which builds a fresh Schedule from the control values, hands it to the
 * view and enables OK only when it is valid and differs from the original. A shared loading flag
 * mutes the handlers while code, rather than the user, sets control values, so one change does not
 * set off a chain of rebuilds.
 */
using GaldaTix.Utils;
using GaldaTix.Utils.Forms;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace GaldaTix.Controls.ScheduleEditor
{
    public class ScheduleEditor : System.Windows.Forms.Form
    {
        /// <summary>
        /// The schedule given to the constructor. It is only read: it seeds the controls on Load
        /// and is the baseline for HaveChanges.
        /// </summary>
        private Schedule referenceSchedule;

        /// <summary>
        /// While true, the CheckedChanged and ValueChanged handlers return at once. Code that sets
        /// several controls in a row raises it so intermediate states are not rebuilt or reacted
        /// to.
        /// </summary>
        private bool loading;
        /// <summary>
        /// Weekday check boxes from Monday to Sunday, index-parallel to DaysOfWeekArray. The
        /// designer declares saturday before friday, so this array, not declaration order, sets the
        /// index.
        /// </summary>
        private readonly System.Windows.Forms.CheckBox[] dayCheckBoxes;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.RadioButton everyDayRadioButton;
        private System.Windows.Forms.RadioButton definedDaysOfWeekRadioButton;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.NumericUpDown beginMinutesNumericUpDown;
        private System.Windows.Forms.NumericUpDown beginHoursNumericUpDown;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.NumericUpDown endMinutesNumericUpDown;
        private System.Windows.Forms.NumericUpDown endHoursNumericUpDown;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.NumericUpDown periodMinutesNumericUpDown;
        private System.Windows.Forms.NumericUpDown periodHoursNumericUpDown;
        private System.Windows.Forms.Button okButton;
        private System.Windows.Forms.Button cancelButton;
        private System.Windows.Forms.Label label4;
        private ScheduleView scheduleView;
        private System.Windows.Forms.CheckBox mondayCheckBox;
        private System.Windows.Forms.CheckBox tuesdayCheckBox;
        private System.Windows.Forms.CheckBox wednesdayCheckBox;
        private System.Windows.Forms.CheckBox thursdayCheckBox;
        private System.Windows.Forms.CheckBox saturdayCheckBox;
        private System.Windows.Forms.CheckBox fridayCheckBox;
        private System.Windows.Forms.CheckBox sundayCheckBox;
        private System.Windows.Forms.RadioButton onceInDayRadioButton;
        private System.Windows.Forms.RadioButton manyRadioButton;
        private System.Windows.Forms.NumericUpDown onceMinutesNumericUpDown;
        private System.Windows.Forms.NumericUpDown onceHourNumericUpDown;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.Label dayOfMonthLabel;
        private System.Windows.Forms.NumericUpDown dayOfMonthUpDown;
        private System.Windows.Forms.RadioButton onceAMonthRadioButton;

        /// <summary>
        /// Flag for each index of dayCheckBoxes. DayOfWeek ORs these together and Load tests each
        /// of them against the reference schedule.
        /// </summary>
        private static readonly ScheduleDayOfWeek[] DaysOfWeekArray = new[]
                                             {
                                                 ScheduleDayOfWeek.Monday,
                                                 ScheduleDayOfWeek.Tuesday,
                                                 ScheduleDayOfWeek.Wednesday,
                                                 ScheduleDayOfWeek.Thursday,
                                                 ScheduleDayOfWeek.Friday,
                                                 ScheduleDayOfWeek.Saturday,
                                                 ScheduleDayOfWeek.Sunday
                                             };

        /// <summary>
        /// The form has to be built before dayCheckBoxes can be filled, because InitializeComponent
        /// is what creates the check boxes.
        /// </summary>
        public ScheduleEditor(Schedule schedule)
        {
            referenceSchedule = schedule;
            InitializeComponent();
            dayCheckBoxes = new[]
                                {
                                    mondayCheckBox,tuesdayCheckBox,wednesdayCheckBox,
                                    thursdayCheckBox,fridayCheckBox,saturdayCheckBox,
                                    sundayCheckBox
                                };
        }

        /// <summary>
        /// The edited result lives in the preview control, so reading this after the dialog closes
        /// gives what the user last built.
        /// </summary>
        public Schedule Schedule
        {
            get { return scheduleView.Schedule; }
            private set
            {
                if (value != scheduleView.Schedule)
                {
                    scheduleView.Schedule = value;
                }
            }
        }

        /// <summary>
        /// In once-a-day mode, Period, Begin and End all return the single once time. For example,
        /// once at 9:30 gives 9:30 for all three; otherwise each reads its own pair of spinners.
        /// </summary>
        public ScheduleTime Period
        {
            get { return onceInDayRadioButton.Checked ? new ScheduleTime((int)onceHourNumericUpDown.Value, (int)onceMinutesNumericUpDown.Value) : new ScheduleTime((int)periodHoursNumericUpDown.Value, (int)periodMinutesNumericUpDown.Value); }
        }

        public ScheduleTime Begin
        {
            get { return onceInDayRadioButton.Checked ? new ScheduleTime((int)onceHourNumericUpDown.Value, (int)onceMinutesNumericUpDown.Value) : new ScheduleTime((int)beginHoursNumericUpDown.Value, (int)beginMinutesNumericUpDown.Value); }
        }

        public ScheduleTime End
        {
            get { return onceInDayRadioButton.Checked ? new ScheduleTime((int)onceHourNumericUpDown.Value, (int)onceMinutesNumericUpDown.Value) : new ScheduleTime((int)endHoursNumericUpDown.Value, (int)endMinutesNumericUpDown.Value); }
        }

        /// <summary>
        /// EveryDay wins when its radio is checked. Otherwise the checked boxes are ORed, so Monday
        /// plus Wednesday gives Monday|Wednesday, and no boxes gives 0. In monthly mode the boxes
        /// are still read as they stand.
        /// </summary>
        public ScheduleDayOfWeek DayOfWeek
        {
            get
            {
                if (everyDayRadioButton.Checked)
                {
                    return ScheduleDayOfWeek.EveryDay;
                }
                var dayOfWeek = (ScheduleDayOfWeek)0;
                for (var i = 0; i < dayCheckBoxes.Length; i++)
                {
                    dayOfWeek |= dayCheckBoxes[i].Checked ? DaysOfWeekArray[i] : 0;
                }
                return dayOfWeek;
            }
        }

        /// <summary>
        /// Uses the Schedule != operator against the reference, so the outcome depends on how that
        /// type defines inequality.
        /// </summary>
        private bool HaveChanges
        {
            get { return Schedule != referenceSchedule; }
        }

        /// <summary>
        /// Runs with loading raised, so the radio and spinner assignments below do not rebuild the
        /// schedule halfway. The handlers skip their own enabling, so the defined-days branch calls
        /// EnableDayCheckBoxes itself.
        /// </summary>
        private void ScheduleEditor_Load(object sender, EventArgs e)
        {
            loading = true;
            if (referenceSchedule.IsMonthly)
            {
                // Checking this radio runs its handler, which sets the day to today's date. The
                // reference day is assigned only afterwards so it overwrites that.
                onceAMonthRadioButton.Checked = true;
                dayOfMonthUpDown.Value = referenceSchedule.DayOfMonth;
            }
            else
                if (referenceSchedule.IsEveryDay)
                {
                    everyDayRadioButton.Checked = true;
                }
                else
                {
                    definedDaysOfWeekRadioButton.Checked = true;
                    EnableDayCheckBoxes(true);
                    for (var i = 0; i < dayCheckBoxes.Length; i++)
                    {
                        var day = DaysOfWeekArray[i];
                        SetDayCheck(i, (referenceSchedule.DayOfWeek & day) == day);
                    }
                }
            // The once and period spinners both start from the stored Period, because in
            // once-a-day mode the schedule carries its single time there.
            onceHourNumericUpDown.Value = referenceSchedule.Period.Hour;
            onceMinutesNumericUpDown.Value = referenceSchedule.Period.Minute;
            periodHoursNumericUpDown.Value = referenceSchedule.Period.Hour;
            periodMinutesNumericUpDown.Value = referenceSchedule.Period.Minute;
            beginHoursNumericUpDown.Value = referenceSchedule.Begin.Hour;
            beginMinutesNumericUpDown.Value = referenceSchedule.Begin.Minute;
            endHoursNumericUpDown.Value = referenceSchedule.End.Hour;
            endMinutesNumericUpDown.Value = referenceSchedule.End.Minute;
            onceInDayRadioButton.Checked = referenceSchedule.IsOnceInDay;
            manyRadioButton.Checked = !referenceSchedule.IsOnceInDay;
            loading = false;
            // Builds the first preview and the OK state once all controls hold the reference
            // values.
            UpdateSchedule();
        }

        /// <summary>
        /// Turns the controls into a Schedule. Day of month is 0 unless monthly mode is on, and
        /// once-a-day mode adds the OnceInDay flag to the weekday flags. When the result is
        /// invalid, the method returns after disabling OK and leaves the enabled states as they
        /// were.
        /// </summary>
        private void UpdateSchedule()
        {
            var dayOfMonth = onceAMonthRadioButton.Checked ? (int)dayOfMonthUpDown.Value : 0;
            var dayOfWeek = DayOfWeek;
            if (onceInDayRadioButton.Checked)
            {
                dayOfWeek |= ScheduleDayOfWeek.OnceInDay;
            }
            var schedule = new Schedule(Period, Begin, End, dayOfWeek, dayOfMonth);
            Schedule = schedule;
            okButton.Enabled = schedule.IsValid && HaveChanges;
            var onceInDay = schedule.IsOnceInDay;
            if (!schedule.IsValid)
            {
                return;
            }
            // Syncs the mode radios to what the built schedule reports. WinForms raises
            // CheckedChanged only if a value actually changes.
            onceInDayRadioButton.Checked = onceInDay;
            manyRadioButton.Checked = !onceInDay;
            onceHourNumericUpDown.Enabled = onceInDay;
            onceMinutesNumericUpDown.Enabled = onceInDay;
            beginHoursNumericUpDown.Enabled = !onceInDay;
            beginMinutesNumericUpDown.Enabled = !onceInDay;
            endHoursNumericUpDown.Enabled = !onceInDay;
            endMinutesNumericUpDown.Enabled = !onceInDay;

            periodHoursNumericUpDown.Enabled = !onceInDay;
            periodMinutesNumericUpDown.Enabled = !onceInDay;
        }

        private void EnableDayCheckBoxes(bool enable)
        {
            Array.ForEach(dayCheckBoxes, cbx => cbx.Enabled = enable);
        }

        /// <summary>
        /// Throws ArgumentOutOfRangeException for an index outside 0..6 instead of letting the
        /// array access fail.
        /// </summary>
        private void SetDayCheck(int index, bool check)
        {
            if (index < 0 || index >= dayCheckBoxes.Length)
            {
                throw new ArgumentOutOfRangeException("index");
            }
            dayCheckBoxes[index].Checked = check;
        }

        /// <summary>
        /// Also runs when the radio is unchecked, which is how the boxes get disabled again. When
        /// it turns on, all boxes are cleared and Monday is checked under loading. Without that,
        /// DayCheckBoxCheckedChanged would see zero checked days and switch straight back to every
        /// day.
        /// </summary>
        private void DefinedDaysOfWeekRadioButtonCheckedChanged(object sender, EventArgs e)
        {
            if (loading)
            {
                return;
            }
            EnableDayCheckBoxes(definedDaysOfWeekRadioButton.Checked);
            loading = true;
            if (definedDaysOfWeekRadioButton.Checked)
            {
                Array.ForEach(dayCheckBoxes, cbx => cbx.Checked = false);
                SetDayCheck(0, true);
            }
            loading = false;
            UpdateSchedule();
        }

        /// <summary>
        /// Shared by every spinner, including the day-of-month one.
        /// </summary>
        private void NumericUpDownValueChanged(object sender, EventArgs e)
        {
            if (loading)
            {
                return;
            }
            UpdateSchedule();
        }

        /// <summary>
        /// Asks for confirmation only when there are changes. Answering no keeps the dialog open.
        /// </summary>
        private void CancelButtonClick(object sender, EventArgs e)
        {
            var ok = true;
            if (HaveChanges)
            {
                ok = FormExtension.AskBoxYesNo(this, "Отменить изменения?") == System.Windows.Forms.DialogResult.Yes;
            }
            if (!ok) { return; }
            DialogResult = System.Windows.Forms.DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// Same confirmation rule as cancel. On yes, DialogResult.OK tells the caller to read
        /// Schedule.
        /// </summary>
        private void OkButtonClick(object sender, EventArgs e)
        {
            var ok = true;
            if (HaveChanges)
            {
                ok = FormExtension.AskBoxYesNo(this, "Сохранить изменения?") == System.Windows.Forms.DialogResult.Yes;
            }
            if (!ok) { return; }
            DialogResult = System.Windows.Forms.DialogResult.OK;
            Close();
        }

        /// <summary>
        /// Counts checked boxes. Zero or all seven are treated as every day: for example,
        /// unchecking the last remaining day checks everyDayRadioButton, and its sibling's handler
        /// then disables the boxes.
        /// </summary>
        private void DayCheckBoxCheckedChanged(object sender, EventArgs e)
        {
            if (loading)
            {
                return;
            }

            var checkedCount = 0;
            Array.ForEach(dayCheckBoxes, cbx => checkedCount += cbx.Checked ? 1 : 0);
            if (checkedCount == 0 || checkedCount == dayCheckBoxes.Length)
            {
                everyDayRadioButton.Checked = true;
            }
            UpdateSchedule();
        }

        /// <summary>
        /// Keeps the buttons on the system control color whatever back color the form is given.
        /// </summary>
        private void ScheduleEditor_BackColorChanged(object sender, EventArgs e)
        {
            cancelButton.BackColor = okButton.BackColor = SystemColors.Control;
            cancelButton.UseVisualStyleBackColor = okButton.UseVisualStyleBackColor = true;
        }

        /// <summary>
        /// Switching between the two mode radios raises both this handler and
        /// ManyRadioButtonCheckedChanged. Both pass the same value to EnableOnce, so the result
        /// does not depend on which runs first.
        /// </summary>
        private void OnceInDayRadioButtonCheckedChanged(object sender, EventArgs e)
        {
            if (loading)
            {
                return;
            }

            EnableOnce(onceInDayRadioButton.Checked);
            UpdateSchedule();
        }

        private void ManyRadioButtonCheckedChanged(object sender, EventArgs e)
        {
            if (loading)
            {
                return;
            }

            EnableOnce(!manyRadioButton.Checked);
            UpdateSchedule();
        }

        /// <summary>
        /// Runs under loading so the spinner writes do not each rebuild the schedule. Entering once
        /// mode copies the period time into once, begin and end: a period of 1:30 makes all of them
        /// 1:30. Leaving once mode resets to every 0:10 from 8:00 to 20:00.
        /// </summary>
        private void EnableOnce(bool enable)
        {
            loading = true;
            if (enable)
            {
                beginHoursNumericUpDown.Value = endHoursNumericUpDown.Value =
                    onceHourNumericUpDown.Value = periodHoursNumericUpDown.Value =
                    periodHoursNumericUpDown.Value;
                beginMinutesNumericUpDown.Value = endMinutesNumericUpDown.Value =
                    onceMinutesNumericUpDown.Value = periodMinutesNumericUpDown.Value =
                    periodMinutesNumericUpDown.Value;
            }
            else
            {
                onceHourNumericUpDown.Value =
                    periodHoursNumericUpDown.Value = 0;
                onceMinutesNumericUpDown.Value =
                    periodMinutesNumericUpDown.Value = 10;
                beginHoursNumericUpDown.Value = 8;
                endHoursNumericUpDown.Value = 20;
                beginMinutesNumericUpDown.Value =
                    endMinutesNumericUpDown.Value = 0;
            }

            loading = false;
        }

        /// <summary>
        /// Keeps the caller's loading state instead of clearing it, because Load checks this radio
        /// while loading must stay raised. Today's day always fits the spinner's 1..31 range.
        /// </summary>
        private void OnceAMonthRadioButtonCheckedChanged(object sender, EventArgs e)
        {
            var wasLoading = loading;
            loading = true;
            dayOfMonthLabel.Enabled = dayOfMonthUpDown.Enabled = onceAMonthRadioButton.Checked;
            if (onceAMonthRadioButton.Checked)
            {
                dayOfMonthUpDown.Value = DateTime.Now.Day;
            }
            loading = wasLoading;
            if (loading)
            {
                return;
            }
            UpdateSchedule();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Radio buttons in the same container are mutually exclusive. panel1 therefore holds the
        /// every-day, weekdays and monthly choice, and panel2 separately holds once or many times a
        /// day. Spinner limits are 0..23 for hours, 0..59 for minutes and 1..31 for the day of
        /// month.
        /// </summary>
        private void InitializeComponent()
        {
            this.everyDayRadioButton = new System.Windows.Forms.RadioButton();
            this.definedDaysOfWeekRadioButton = new System.Windows.Forms.RadioButton();
            this.label1 = new System.Windows.Forms.Label();
            this.beginMinutesNumericUpDown = new System.Windows.Forms.NumericUpDown();
            this.beginHoursNumericUpDown = new System.Windows.Forms.NumericUpDown();
            this.label2 = new System.Windows.Forms.Label();
            this.endMinutesNumericUpDown = new System.Windows.Forms.NumericUpDown();
            this.endHoursNumericUpDown = new System.Windows.Forms.NumericUpDown();
            this.label3 = new System.Windows.Forms.Label();
            this.periodMinutesNumericUpDown = new System.Windows.Forms.NumericUpDown();
            this.periodHoursNumericUpDown = new System.Windows.Forms.NumericUpDown();
            this.okButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.label4 = new System.Windows.Forms.Label();
            this.mondayCheckBox = new System.Windows.Forms.CheckBox();
            this.tuesdayCheckBox = new System.Windows.Forms.CheckBox();
            this.wednesdayCheckBox = new System.Windows.Forms.CheckBox();
            this.thursdayCheckBox = new System.Windows.Forms.CheckBox();
            this.saturdayCheckBox = new System.Windows.Forms.CheckBox();
            this.fridayCheckBox = new System.Windows.Forms.CheckBox();
            this.sundayCheckBox = new System.Windows.Forms.CheckBox();
            this.onceInDayRadioButton = new System.Windows.Forms.RadioButton();
            this.manyRadioButton = new System.Windows.Forms.RadioButton();
            this.onceMinutesNumericUpDown = new System.Windows.Forms.NumericUpDown();
            this.onceHourNumericUpDown = new System.Windows.Forms.NumericUpDown();
            this.label5 = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.dayOfMonthLabel = new System.Windows.Forms.Label();
            this.dayOfMonthUpDown = new System.Windows.Forms.NumericUpDown();
            this.onceAMonthRadioButton = new System.Windows.Forms.RadioButton();
            this.panel2 = new System.Windows.Forms.Panel();
            this.scheduleView = new ScheduleView();
            ((System.ComponentModel.ISupportInitialize)(this.beginMinutesNumericUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.beginHoursNumericUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.endMinutesNumericUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.endHoursNumericUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.periodMinutesNumericUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.periodHoursNumericUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.onceMinutesNumericUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.onceHourNumericUpDown)).BeginInit();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dayOfMonthUpDown)).BeginInit();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // everyDayRadioButton
            // 
            this.everyDayRadioButton.AutoSize = true;
            this.everyDayRadioButton.Checked = true;
            this.everyDayRadioButton.Location = new System.Drawing.Point(3, 3);
            this.everyDayRadioButton.Name = "everyDayRadioButton";
            this.everyDayRadioButton.Size = new System.Drawing.Size(93, 17);
            this.everyDayRadioButton.TabIndex = 0;
            this.everyDayRadioButton.TabStop = true;
            this.everyDayRadioButton.Text = "Каждый день";
            this.everyDayRadioButton.UseVisualStyleBackColor = true;
            // 
            // definedDaysOfWeekRadioButton
            // 
            this.definedDaysOfWeekRadioButton.AutoSize = true;
            this.definedDaysOfWeekRadioButton.Location = new System.Drawing.Point(3, 26);
            this.definedDaysOfWeekRadioButton.Name = "definedDaysOfWeekRadioButton";
            this.definedDaysOfWeekRadioButton.Size = new System.Drawing.Size(146, 17);
            this.definedDaysOfWeekRadioButton.TabIndex = 1;
            this.definedDaysOfWeekRadioButton.Text = "Указаный день недели:";
            this.definedDaysOfWeekRadioButton.UseVisualStyleBackColor = true;
            this.definedDaysOfWeekRadioButton.CheckedChanged += new System.EventHandler(this.DefinedDaysOfWeekRadioButtonCheckedChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(5, 97);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(13, 13);
            this.label1.TabIndex = 2;
            this.label1.Text = "с";
            // 
            // beginMinutesNumericUpDown
            // 
            this.beginMinutesNumericUpDown.Location = new System.Drawing.Point(66, 95);
            this.beginMinutesNumericUpDown.Maximum = new decimal(new int[] { 59, 0, 0, 0 });
            this.beginMinutesNumericUpDown.Name = "beginMinutesNumericUpDown";
            this.beginMinutesNumericUpDown.Size = new System.Drawing.Size(36, 20);
            this.beginMinutesNumericUpDown.TabIndex = 5;
            this.beginMinutesNumericUpDown.Value = new decimal(new int[] { 59, 0, 0, 0 });
            this.beginMinutesNumericUpDown.ValueChanged += new System.EventHandler(this.NumericUpDownValueChanged);
            // 
            // beginHoursNumericUpDown
            // 
            this.beginHoursNumericUpDown.Location = new System.Drawing.Point(24, 95);
            this.beginHoursNumericUpDown.Maximum = new decimal(new int[] { 23, 0, 0, 0 });
            this.beginHoursNumericUpDown.Name = "beginHoursNumericUpDown";
            this.beginHoursNumericUpDown.Size = new System.Drawing.Size(36, 20);
            this.beginHoursNumericUpDown.TabIndex = 4;
            this.beginHoursNumericUpDown.Value = new decimal(new int[] { 23, 0, 0, 0 });
            this.beginHoursNumericUpDown.ValueChanged += new System.EventHandler(this.NumericUpDownValueChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(106, 97);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(19, 13);
            this.label2.TabIndex = 2;
            this.label2.Text = "по";
            // 
            // endMinutesNumericUpDown
            // 
            this.endMinutesNumericUpDown.Location = new System.Drawing.Point(173, 95);
            this.endMinutesNumericUpDown.Maximum = new decimal(new int[] { 59, 0, 0, 0 });
            this.endMinutesNumericUpDown.Name = "endMinutesNumericUpDown";
            this.endMinutesNumericUpDown.Size = new System.Drawing.Size(36, 20);
            this.endMinutesNumericUpDown.TabIndex = 7;
            this.endMinutesNumericUpDown.Value = new decimal(new int[] { 59, 0, 0, 0 });
            this.endMinutesNumericUpDown.ValueChanged += new System.EventHandler(this.NumericUpDownValueChanged);
            // 
            // endHoursNumericUpDown
            // 
            this.endHoursNumericUpDown.Location = new System.Drawing.Point(131, 95);
            this.endHoursNumericUpDown.Maximum = new decimal(new int[] { 23, 0, 0, 0 });
            this.endHoursNumericUpDown.Name = "endHoursNumericUpDown";
            this.endHoursNumericUpDown.Size = new System.Drawing.Size(36, 20);
            this.endHoursNumericUpDown.TabIndex = 6;
            this.endHoursNumericUpDown.Value = new decimal(new int[] { 23, 0, 0, 0 });
            this.endHoursNumericUpDown.ValueChanged += new System.EventHandler(this.NumericUpDownValueChanged);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(5, 126);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(66, 13);
            this.label3.TabIndex = 2;
            this.label3.Text = "с периодом";
            // 
            // periodMinutesNumericUpDown
            // 
            this.periodMinutesNumericUpDown.Location = new System.Drawing.Point(66, 142);
            this.periodMinutesNumericUpDown.Maximum = new decimal(new int[] { 59, 0, 0, 0 });
            this.periodMinutesNumericUpDown.Name = "periodMinutesNumericUpDown";
            this.periodMinutesNumericUpDown.Size = new System.Drawing.Size(36, 20);
            this.periodMinutesNumericUpDown.TabIndex = 9;
            this.periodMinutesNumericUpDown.Value = new decimal(new int[] { 59, 0, 0, 0 });
            this.periodMinutesNumericUpDown.ValueChanged += new System.EventHandler(this.NumericUpDownValueChanged);
            // 
            // periodHoursNumericUpDown
            // 
            this.periodHoursNumericUpDown.Location = new System.Drawing.Point(24, 142);
            this.periodHoursNumericUpDown.Maximum = new decimal(new int[] { 23, 0, 0, 0 });
            this.periodHoursNumericUpDown.Name = "periodHoursNumericUpDown";
            this.periodHoursNumericUpDown.Size = new System.Drawing.Size(36, 20);
            this.periodHoursNumericUpDown.TabIndex = 8;
            this.periodHoursNumericUpDown.Value = new decimal(new int[] { 23, 0, 0, 0 });
            this.periodHoursNumericUpDown.ValueChanged += new System.EventHandler(this.NumericUpDownValueChanged);
            // 
            // okButton
            // 
            this.okButton.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.okButton.Location = new System.Drawing.Point(117, 247);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.TabIndex = 0;
            this.okButton.Text = "ОК";
            this.okButton.UseVisualStyleBackColor = true;
            this.okButton.Click += new System.EventHandler(this.OkButtonClick);
            // 
            // cancelButton
            // 
            this.cancelButton.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.cancelButton.Location = new System.Drawing.Point(198, 247);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.TabIndex = 1;
            this.cancelButton.Text = "Отмена";
            this.cancelButton.UseVisualStyleBackColor = true;
            this.cancelButton.Click += new System.EventHandler(this.CancelButtonClick);
            // 
            // label4
            // 
            this.label4.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.label4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.label4.Location = new System.Drawing.Point(12, 277);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(370, 2);
            this.label4.TabIndex = 5;
            // 
            // mondayCheckBox
            // 
            this.mondayCheckBox.AutoSize = true;
            this.mondayCheckBox.Enabled = false;
            this.mondayCheckBox.Location = new System.Drawing.Point(23, 49);
            this.mondayCheckBox.Margin = new System.Windows.Forms.Padding(1);
            this.mondayCheckBox.Name = "mondayCheckBox";
            this.mondayCheckBox.Size = new System.Drawing.Size(92, 17);
            this.mondayCheckBox.TabIndex = 2;
            this.mondayCheckBox.Text = "понедельник";
            this.mondayCheckBox.UseVisualStyleBackColor = true;
            this.mondayCheckBox.CheckedChanged += new System.EventHandler(this.DayCheckBoxCheckedChanged);
            // 
            // tuesdayCheckBox
            // 
            this.tuesdayCheckBox.AutoSize = true;
            this.tuesdayCheckBox.Enabled = false;
            this.tuesdayCheckBox.Location = new System.Drawing.Point(23, 68);
            this.tuesdayCheckBox.Margin = new System.Windows.Forms.Padding(1);
            this.tuesdayCheckBox.Name = "tuesdayCheckBox";
            this.tuesdayCheckBox.Size = new System.Drawing.Size(67, 17);
            this.tuesdayCheckBox.TabIndex = 3;
            this.tuesdayCheckBox.Text = "вторник";
            this.tuesdayCheckBox.UseVisualStyleBackColor = true;
            this.tuesdayCheckBox.CheckedChanged += new System.EventHandler(this.DayCheckBoxCheckedChanged);
            // 
            // wednesdayCheckBox
            // 
            this.wednesdayCheckBox.AutoSize = true;
            this.wednesdayCheckBox.Enabled = false;
            this.wednesdayCheckBox.Location = new System.Drawing.Point(23, 87);
            this.wednesdayCheckBox.Margin = new System.Windows.Forms.Padding(1);
            this.wednesdayCheckBox.Name = "wednesdayCheckBox";
            this.wednesdayCheckBox.Size = new System.Drawing.Size(56, 17);
            this.wednesdayCheckBox.TabIndex = 4;
            this.wednesdayCheckBox.Text = "среда";
            this.wednesdayCheckBox.UseVisualStyleBackColor = true;
            this.wednesdayCheckBox.CheckedChanged += new System.EventHandler(this.DayCheckBoxCheckedChanged);
            // 
            // thursdayCheckBox
            // 
            this.thursdayCheckBox.AutoSize = true;
            this.thursdayCheckBox.Enabled = false;
            this.thursdayCheckBox.Location = new System.Drawing.Point(23, 106);
            this.thursdayCheckBox.Margin = new System.Windows.Forms.Padding(1);
            this.thursdayCheckBox.Name = "thursdayCheckBox";
            this.thursdayCheckBox.Size = new System.Drawing.Size(65, 17);
            this.thursdayCheckBox.TabIndex = 5;
            this.thursdayCheckBox.Text = "четверг";
            this.thursdayCheckBox.UseVisualStyleBackColor = true;
            this.thursdayCheckBox.CheckedChanged += new System.EventHandler(this.DayCheckBoxCheckedChanged);
            // 
            // saturdayCheckBox
            // 
            this.saturdayCheckBox.AutoSize = true;
            this.saturdayCheckBox.Enabled = false;
            this.saturdayCheckBox.Location = new System.Drawing.Point(23, 144);
            this.saturdayCheckBox.Margin = new System.Windows.Forms.Padding(1);
            this.saturdayCheckBox.Name = "saturdayCheckBox";
            this.saturdayCheckBox.Size = new System.Drawing.Size(66, 17);
            this.saturdayCheckBox.TabIndex = 7;
            this.saturdayCheckBox.Text = "суббота";
            this.saturdayCheckBox.UseVisualStyleBackColor = true;
            this.saturdayCheckBox.CheckedChanged += new System.EventHandler(this.DayCheckBoxCheckedChanged);
            // 
            // fridayCheckBox
            // 
            this.fridayCheckBox.AutoSize = true;
            this.fridayCheckBox.Enabled = false;
            this.fridayCheckBox.Location = new System.Drawing.Point(23, 125);
            this.fridayCheckBox.Margin = new System.Windows.Forms.Padding(1);
            this.fridayCheckBox.Name = "fridayCheckBox";
            this.fridayCheckBox.Size = new System.Drawing.Size(67, 17);
            this.fridayCheckBox.TabIndex = 6;
            this.fridayCheckBox.Text = "пятница";
            this.fridayCheckBox.UseVisualStyleBackColor = true;
            this.fridayCheckBox.CheckedChanged += new System.EventHandler(this.DayCheckBoxCheckedChanged);
            // 
            // sundayCheckBox
            // 
            this.sundayCheckBox.AutoSize = true;
            this.sundayCheckBox.Enabled = false;
            this.sundayCheckBox.Location = new System.Drawing.Point(23, 163);
            this.sundayCheckBox.Margin = new System.Windows.Forms.Padding(1);
            this.sundayCheckBox.Name = "sundayCheckBox";
            this.sundayCheckBox.Size = new System.Drawing.Size(92, 17);
            this.sundayCheckBox.TabIndex = 8;
            this.sundayCheckBox.Text = "воскресенье";
            this.sundayCheckBox.UseVisualStyleBackColor = true;
            this.sundayCheckBox.CheckedChanged += new System.EventHandler(this.DayCheckBoxCheckedChanged);
            // 
            // onceInDayRadioButton
            // 
            this.onceInDayRadioButton.AutoSize = true;
            this.onceInDayRadioButton.Location = new System.Drawing.Point(4, 3);
            this.onceInDayRadioButton.Name = "onceInDayRadioButton";
            this.onceInDayRadioButton.Size = new System.Drawing.Size(108, 17);
            this.onceInDayRadioButton.TabIndex = 0;
            this.onceInDayRadioButton.TabStop = true;
            this.onceInDayRadioButton.Text = "Один раз в день";
            this.onceInDayRadioButton.UseVisualStyleBackColor = true;
            this.onceInDayRadioButton.CheckedChanged += new System.EventHandler(this.OnceInDayRadioButtonCheckedChanged);
            // 
            // manyRadioButton
            // 
            this.manyRadioButton.AutoSize = true;
            this.manyRadioButton.Location = new System.Drawing.Point(4, 67);
            this.manyRadioButton.Name = "manyRadioButton";
            this.manyRadioButton.Size = new System.Drawing.Size(138, 17);
            this.manyRadioButton.TabIndex = 3;
            this.manyRadioButton.TabStop = true;
            this.manyRadioButton.Text = "Несколько раз в день";
            this.manyRadioButton.UseVisualStyleBackColor = true;
            this.manyRadioButton.CheckedChanged += new System.EventHandler(this.ManyRadioButtonCheckedChanged);
            // 
            // onceMinutesNumericUpDown
            // 
            this.onceMinutesNumericUpDown.Location = new System.Drawing.Point(66, 32);
            this.onceMinutesNumericUpDown.Maximum = new decimal(new int[] { 59, 0, 0, 0 });
            this.onceMinutesNumericUpDown.Name = "onceMinutesNumericUpDown";
            this.onceMinutesNumericUpDown.Size = new System.Drawing.Size(36, 20);
            this.onceMinutesNumericUpDown.TabIndex = 2;
            this.onceMinutesNumericUpDown.Value = new decimal(new int[] { 59, 0, 0, 0 });
            this.onceMinutesNumericUpDown.ValueChanged += new System.EventHandler(this.NumericUpDownValueChanged);
            // 
            // onceHourNumericUpDown
            // 
            this.onceHourNumericUpDown.Location = new System.Drawing.Point(24, 32);
            this.onceHourNumericUpDown.Maximum = new decimal(new int[] { 23, 0, 0, 0 });
            this.onceHourNumericUpDown.Name = "onceHourNumericUpDown";
            this.onceHourNumericUpDown.Size = new System.Drawing.Size(36, 20);
            this.onceHourNumericUpDown.TabIndex = 1;
            this.onceHourNumericUpDown.Value = new decimal(new int[] { 23, 0, 0, 0 });
            this.onceHourNumericUpDown.ValueChanged += new System.EventHandler(this.NumericUpDownValueChanged);
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(5, 34);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(13, 13);
            this.label5.TabIndex = 2;
            this.label5.Text = "в";
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.dayOfMonthLabel);
            this.panel1.Controls.Add(this.dayOfMonthUpDown);
            this.panel1.Controls.Add(this.onceAMonthRadioButton);
            this.panel1.Controls.Add(this.everyDayRadioButton);
            this.panel1.Controls.Add(this.definedDaysOfWeekRadioButton);
            this.panel1.Controls.Add(this.mondayCheckBox);
            this.panel1.Controls.Add(this.sundayCheckBox);
            this.panel1.Controls.Add(this.wednesdayCheckBox);
            this.panel1.Controls.Add(this.thursdayCheckBox);
            this.panel1.Controls.Add(this.tuesdayCheckBox);
            this.panel1.Controls.Add(this.fridayCheckBox);
            this.panel1.Controls.Add(this.saturdayCheckBox);
            this.panel1.Location = new System.Drawing.Point(12, 12);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(153, 228);
            this.panel1.TabIndex = 10;
            // 
            // dayOfMonthLabel
            // 
            this.dayOfMonthLabel.AutoSize = true;
            this.dayOfMonthLabel.Enabled = false;
            this.dayOfMonthLabel.Location = new System.Drawing.Point(62, 206);
            this.dayOfMonthLabel.Name = "dayOfMonthLabel";
            this.dayOfMonthLabel.Size = new System.Drawing.Size(36, 13);
            this.dayOfMonthLabel.TabIndex = 11;
            this.dayOfMonthLabel.Text = "числа";
            // 
            // dayOfMonthUpDown
            // 
            this.dayOfMonthUpDown.Enabled = false;
            this.dayOfMonthUpDown.Location = new System.Drawing.Point(23, 204);
            this.dayOfMonthUpDown.Maximum = new decimal(new int[] { 31, 0, 0, 0 });
            this.dayOfMonthUpDown.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
            this.dayOfMonthUpDown.Name = "dayOfMonthUpDown";
            this.dayOfMonthUpDown.Size = new System.Drawing.Size(36, 20);
            this.dayOfMonthUpDown.TabIndex = 10;
            this.dayOfMonthUpDown.Value = new decimal(new int[] { 23, 0, 0, 0 });
            this.dayOfMonthUpDown.ValueChanged += new System.EventHandler(this.NumericUpDownValueChanged);
            // 
            // onceAMonthRadioButton
            // 
            this.onceAMonthRadioButton.AutoSize = true;
            this.onceAMonthRadioButton.Location = new System.Drawing.Point(3, 184);
            this.onceAMonthRadioButton.Name = "onceAMonthRadioButton";
            this.onceAMonthRadioButton.Size = new System.Drawing.Size(88, 17);
            this.onceAMonthRadioButton.TabIndex = 9;
            this.onceAMonthRadioButton.Text = "Раз в месяц";
            this.onceAMonthRadioButton.UseVisualStyleBackColor = true;
            this.onceAMonthRadioButton.CheckedChanged += new System.EventHandler(this.OnceAMonthRadioButtonCheckedChanged);
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.onceInDayRadioButton);
            this.panel2.Controls.Add(this.label1);
            this.panel2.Controls.Add(this.manyRadioButton);
            this.panel2.Controls.Add(this.label5);
            this.panel2.Controls.Add(this.label2);
            this.panel2.Controls.Add(this.label3);
            this.panel2.Controls.Add(this.beginMinutesNumericUpDown);
            this.panel2.Controls.Add(this.endMinutesNumericUpDown);
            this.panel2.Controls.Add(this.periodMinutesNumericUpDown);
            this.panel2.Controls.Add(this.onceHourNumericUpDown);
            this.panel2.Controls.Add(this.beginHoursNumericUpDown);
            this.panel2.Controls.Add(this.periodHoursNumericUpDown);
            this.panel2.Controls.Add(this.onceMinutesNumericUpDown);
            this.panel2.Controls.Add(this.endHoursNumericUpDown);
            this.panel2.Location = new System.Drawing.Point(167, 12);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(217, 228);
            this.panel2.TabIndex = 11;
            // 
            // scheduleView
            // 
            this.scheduleView.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.scheduleView.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.scheduleView.Location = new System.Drawing.Point(12, 287);
            this.scheduleView.Name = "scheduleView";
            this.scheduleView.Size = new System.Drawing.Size(371, 71);
            this.scheduleView.TabIndex = 2;
            // 
            // ScheduleEditor
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(391, 367);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.cancelButton);
            this.Controls.Add(this.okButton);
            this.Controls.Add(this.scheduleView);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "ScheduleEditor";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "ScheduleEditor";
            this.Load += new System.EventHandler(this.ScheduleEditor_Load);
            this.BackColorChanged += new System.EventHandler(this.ScheduleEditor_BackColorChanged);
            ((System.ComponentModel.ISupportInitialize)(this.beginMinutesNumericUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.beginHoursNumericUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.endMinutesNumericUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.endHoursNumericUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.periodMinutesNumericUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.periodHoursNumericUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.onceMinutesNumericUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.onceHourNumericUpDown)).EndInit();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dayOfMonthUpDown)).EndInit();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
