using System;
using System.IO;
using ValriRiaLib;
using LandaRia;
using SPIComServiceSetLib;
using Xunit;
using static ElvaVo.MFTEnums;

namespace SelriTo.Tests
{
    /// <summary>
    /// The server items the connection dialog lists (SchedulerServiceItem): the status text and the
    /// display line of a configured computer. The rest of 017 (AppInitUtil, MELRADEXClientConfig, the
    /// dialogs) reaches ClientConfigGlobals, whose fields hold WPF types, so it does not load here.
    /// </summary>
    public class SchedulerServiceItemTests
    {
        private static readonly string s_Folder = Path.Combine(Path.GetTempPath(), "SelriToTests" + Guid.NewGuid().ToString("N"));
        private static readonly MELRADEXBase s_Base = new MELRADEXBase("SelriToTests", MELRADEXBase.ProductIds.Empty, "1.0", "1.0", false, MELRADEXBase.MELRADEXProgramIds.SyncView);
        private static readonly ComServiceSet s_Set = NewSet();

        private static ComServiceSet NewSet()
        {
            // As AppInitUtil.GetConfiguredComServiceSet builds it, on a configuration file of the test's own.
            var Config = new ValriRia(s_Base, MELRADEXBase.ProductIds.Empty) { ConfigPath = Path.Combine(s_Folder, "Config.xml") };
            Config.ForLocalConfigUtility = false;
            Config.InitServiceConfig2(false, true);
            return new ComServiceSet(s_Base, Config);
        }

        private static string Msg(int n) => MELRADEXBaseSource.MELRADEX_Msg(n);

        private static SchedulerServiceItem NewServer(string Name)
        {
            // As the connection dialog's server list adds a configured computer.
            var Config = s_Set.clsValriRia.FindOrCreateServiceConfig(Name, "", AgentConfig_Flags.None, BindingTypes.NetTcpBinding, EncryptionTypes.Required, 0, Server_ServiceConfigsFlags.scfScheduler);
            var Agent = s_Set.FindOrCreateServiceItem(Name, Server_ServiceConfigsFlags.scfJustCreated, "", AgentConfig_Flags.acfJob_Remote);
            return new SchedulerServiceItem(Config, Agent);
        }

        [Fact]
        public void StatusMessage_ServerNotConnected_SaysHowItIsConfiguredFirst()
        {
            var Server = NewServer("SelriToSrv1");
            Assert.False(Server.ComService.StatusConnected);
            Assert.Equal(Msg(5701), Server.StatusMessage);

            Server.ComService.ComputerConfig.ServiceConfigsFlags |= Server_ServiceConfigsFlags.ConfiguredLocal;
            Assert.Equal(Msg(5727) + Msg(5701), Server.StatusMessage);

            // A locally deployed configuration is named before a failover or local one.
            Server.ComService.ComputerConfig.ServiceConfigsFlags |= Server_ServiceConfigsFlags.ErrorCheckFailover;
            Assert.Equal(Msg(6721) + Msg(5701), Server.StatusMessage);
            Server.ComService.ComputerConfig.ServiceConfigsFlags |= Server_ServiceConfigsFlags.DeployLocallyConfigured;
            Assert.Equal(Msg(6720) + Msg(5701), Server.StatusMessage);
        }

        [Fact]
        public void DisplayLine_NamesTheDatabaseUnlessFailoverOrDeployedLocally()
        {
            var Server = NewServer("SelriToSrv2");
            string Name = Server.ComService.DisplayName();
            Assert.Equal(Name + string.Format(Msg(5704), Server.ServiceConfig.SourceDBName), Server.ToString());

            // A locally configured server still names its database.
            Server.ComService.ComputerConfig.ServiceConfigsFlags |= Server_ServiceConfigsFlags.ConfiguredLocal;
            Assert.Equal(Name + string.Format(Msg(5704), Server.ServiceConfig.SourceDBName), Server.ToString());

            Server.ComService.ComputerConfig.ServiceConfigsFlags |= Server_ServiceConfigsFlags.ErrorCheckFailover;
            Assert.Equal(Name + Msg(6728), Server.ToString());
        }
    }
}
