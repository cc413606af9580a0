/*
 * Registers a service under type T using a parameterless factory instead of a
 * ServiceCreatorCallback.
 */
namespace DevExpress.XtraReports.Design.NetCore {
    using System;
    using System.ComponentModel.Design;

    static class ServiceContainerCallbackExtensions {
        internal static void AddService<T>(this IServiceContainer container, Func<T> callback) {
            // The container and type arguments are discarded; the service is keyed by typeof(T).
            container.AddService(typeof(T), (c, t) => callback());
        }
    }
}
