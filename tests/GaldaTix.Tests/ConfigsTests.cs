/*
 * Checks that ServiceConfig.ConfigPath ends in GaldaTix/MarketBackup/Service.config and that
 * reading Instance writes that file after it is deleted. It also checks that Save keeps the
 * previous file as .old and writes XML that XmlSerializer reads back as a ServiceConfig.
 */
using System.IO;
using System.Xml.Serialization;
using GaldaTix.Configs.MarketBackup;
using Xunit;

namespace GaldaTix.Tests
{
    public class ConfigsTests
    {
        [Fact]
        public void ServiceConfigIsSavedUnderCompanyFolderAndReadBack()
        {
            Assert.EndsWith(Path.Combine("GaldaTix", "MarketBackup", "Service.config"), ServiceConfig.ConfigPath);
            File.Delete(ServiceConfig.ConfigPath);

            Assert.NotNull(ServiceConfig.Instance);
            Assert.True(File.Exists(ServiceConfig.ConfigPath));

            ServiceConfig.Save();
            Assert.True(File.Exists(ServiceConfig.ConfigPath + ".old"));
            using (var stream = File.OpenRead(ServiceConfig.ConfigPath))
            {
                Assert.IsType<ServiceConfig>(new XmlSerializer(typeof(ServiceConfig)).Deserialize(stream));
            }
        }
    }
}
