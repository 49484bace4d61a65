using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>Handler OweCustomer as the store's credit query posts it: the shipped organization's back system is found,
    /// and with no ERP server set the handler refuses in its own words.</summary>
    public class BackSystemTests
    {
        [Fact]
        public void ACreditQueryIsRefusedWithoutTheBackSystemsServer()
        {
            string query = "<data><Filter>" + HeadOffice.Filter("fintType", 0) + HeadOffice.Filter("CustomerCode", "C001")
                + HeadOffice.Filter("AccountID", "A0000000-0000-0000-0000-000000000001") + HeadOffice.Filter("Language", "zh-CN") + "</Filter></data>";

            Assert.Equal("无法取得后台系统服务器地址，请检查配置！", HeadOffice.Error(HeadOffice.Call("OweCustomer", query, true)));
        }
    }
}
