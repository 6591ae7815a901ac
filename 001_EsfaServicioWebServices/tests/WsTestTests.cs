/*
 * Checks that calling HelloWorld on WsTest with condo C1, month 12 and year 2026 returns the
 * expected confirmation text.
 */
using Xunit;

namespace EsfaServicio.Tests
{
    public class WsTestTests
    {
        [Fact]
        public void HelloWorld_returns_the_ERP_services_RunSP_text()
        {
            Assert.Equal("1|_SBO_SP_CalculosAsignacionesRubros ejecutado para C1 12/2026",
                Soap.Result("WsTest", "HelloWorld", "condo", "C1", "mes", "12", "year", 2026));
        }
    }
}
