// Stand-in: namespaces the files import and use nothing from (Microsoft.WindowsAPICodePack.Shell, VELRIDEX); no registry serves them.
namespace Microsoft.WindowsAPICodePack.Shell { public static class NamespaceMarker { } }
namespace VELRIDEX { public static class NamespaceMarker { } }
