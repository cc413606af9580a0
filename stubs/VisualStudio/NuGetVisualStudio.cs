// Stand-in for NuGet.VisualStudio (the NuGet package manager's Visual Studio interfaces).
namespace NuGet.VisualStudio {
    public interface IVsPackageMetadata { string Id { get; } string InstallPath { get; } }
}
