using UFIDA.U8.DRP.Lib.Business.U8DRP_License;
using Xunit;

namespace UFIDA.U8.DRP.Lib.Business.U8DRP_License.Tests
{
    /// <summary>The licence component: with no dongle monitor service there is no licence for any module.</summary>
    public class LicenseCTests
    {
        // As the data-exchange server asks for a module's licence (025 LicenseInfo.ReadLicenseInfo).
        [Fact]
        public void ModuleLicenceIsRefusedWithoutTheDongleService()
        {
            object error = "";
            short count = new LicenseC().GetModelLicense("1S", ref error);
            Assert.Equal(0, count);
            Assert.Equal("未找到加密狗监听服务。", error);
        }
    }
}
