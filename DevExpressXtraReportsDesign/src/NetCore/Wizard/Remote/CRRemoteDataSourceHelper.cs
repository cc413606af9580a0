/*
 * Checks through the external designer tool whether MongoDB support is present, turning every
 * failure into false.
 */
using System;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.XtraReports.Design.VSCore;

namespace DevExpress.XtraReports.Design.NetCore.Wizard.Remote {
    static class CRRemoteDataSourceHelper {
        internal static bool ValidateMongoDBDataSourceType(ExternalDesignerToolLauncher externalToolLauncher, IExceptionHandler exceptionHandler) {
            try {
                // A null launcher or wrapper yields false; any exception is replaced by a message
                // about installing the MongoDB.Driver package, and then false is returned.
                return externalToolLauncher?.ExternalDesignerToolWrapper?.CheckMongoDBDependency() ?? false;
            } catch {
                exceptionHandler.HandleException(new Exception("Install the MongoDB.Driver NuGet package to work with MongoDB data in your project. Note that you should rebuild the project after you install the package, and only then add the MongoDB Data Source to your report."));
            }
            return false;
        }
    }
}
