/*
 * Checks that password encryption round-trips, and checks the backup-plan file format, both the
 * current one written by SaveTo and an older one without a version line.
 */
using System;
using System.IO;
using GaldaTix.Utils;
using GaldaTix.Utils.Cryptography;
using Xunit;

namespace GaldaTix.Tests
{
    public class UtilsFilesTests
    {
        [Fact]
        public void PasswordIsEncryptedAndDecryptedBack()
        {
            var data = CryptUtils.EncryptString("пароль пользователя");

            Assert.False(data.IsEmpty);
            // The encrypted bytes differ from the plain UTF-16 text yet decrypt back; equal text
            // gives equal data and different text gives different data.
            Assert.NotEqual(System.Text.Encoding.Unicode.GetBytes("пароль пользователя"), data.ToByteArray());
            Assert.Equal("пароль пользователя", data.DecryptString());
            Assert.Equal(data, CryptUtils.EncryptString("пароль пользователя"));
            Assert.NotEqual(data, CryptUtils.EncryptString("другой пароль"));
        }

        [Fact]
        public void BackupPlanIsSavedToFileAndReadBack()
        {
            var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "galdatix-plans-" + Guid.NewGuid())).FullName;
            try
            {
                var schedule = Schedule.Parse("[01:00;05:00],00:45,096");
                // Saved as the plan name plus .mbk in the folder, which is the path both the
                // reading constructor and GetPlansFileName find.
                new BackupPlan("Ночной", "Market", "/backup", schedule, 20, 7, "/copy").SaveTo(dir);

                var plan = new BackupPlan(Path.Combine(dir, "Ночной.mbk"));
                Assert.Equal("Ночной", plan.Name);
                Assert.Equal("Market", plan.BaseName);
                Assert.Equal("/backup", plan.BackupPath);
                Assert.Equal("/copy", plan.CopyBackupPath);
                Assert.Equal(schedule, plan.Schedule);
                Assert.Equal(20, plan.LogMin);
                Assert.Equal(7, plan.DeleteOldLogDays);
                Assert.Equal(new[] { Path.Combine(dir, "Ночной.mbk") }, BackupPlan.GetPlansFileName(dir));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void OldBackupPlanWithoutVersionIsRead()
        {
            var fileName = Path.Combine(Path.GetTempPath(), "galdatix-old-" + Guid.NewGuid() + ".mbk");
            try
            {
                // In the old format, hour and min become the begin time 03:30 of an every-day
                // schedule and minlog becomes LogMin; DeleteOldLogDays falls back to 3 when
                // absent.
                File.WriteAllText(fileName, "Base=Market\nPath=/backup\nhour=3\nmin=30\nminlog=10\n");
                var plan = new BackupPlan(fileName);

                Assert.Equal(new ScheduleTime(3, 30), plan.Schedule.Begin);
                Assert.True(plan.Schedule.IsEveryDay);
                Assert.Equal(10, plan.LogMin);
                Assert.Equal(3, plan.DeleteOldLogDays);

                // An unknown version, 9 here, is rejected with BackupPlanException.
                File.WriteAllText(fileName, "Version=9\nBase=Market\nPath=/backup\n");
                Assert.Throws<BackupPlanException>(() => new BackupPlan(fileName));
            }
            finally
            {
                File.Delete(fileName);
            }
        }
    }
}
