/*
 * Runs once before any test in the assembly: it deploys the database project, then generates data
 * through DatabaseTestClass.TestService.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Microsoft.VisualStudio.TeamSystem.Data.UnitTesting;

namespace ADFinder.CustomControls
{
    [TestClass()]
    public class DatabaseSetup
    {
        [AssemblyInitializeAttribute()]
        public static void IntializeAssembly(TestContext ctx)
        {
            DatabaseTestClass.TestService.DeployDatabaseProject();
            DatabaseTestClass.TestService.GenerateData();
        }
    }
}
