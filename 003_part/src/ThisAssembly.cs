using System;
using System.CodeDom.Compiler;
using System.Diagnostics.CodeAnalysis;

/// <summary>
/// A utility class to determine a process/applications in-process identity. 
/// </summary>
[GeneratedCode("Nerdbank.GitVersioning.Tasks", "3.6.133.12845")]
[ExcludeFromCodeCoverage]
internal static class ThisAssembly
{
    /// <summary>
    /// The Git commit ID (SHA-1) of HEAD.
    /// </summary>
    internal const string GitCommitId = @"22ca55739f08318cfb559de75530e4c3487847c8";

    /// <summary>
    /// The UTC date of the Git commit.
    /// </summary>
    internal static readonly DateTime GitCommitDate = new DateTime(638374148820000000, DateTimeKind.Utc);

    /// <summary>
    /// The name of the assembly.
    /// </summary>
    internal const string AssemblyName = "System.IO.Abstractions";

    /// <summary>
    /// The title, set by the MSBuild property <c>AssemblyTitle</c> (or defaults to <see cref="AssemblyName"/>)
    /// </summary>
    internal const string AssemblyTitle = "System.IO.Abstractions";

    /// <summary>
    /// The <c>InformationalVersion</c> of the assembly (or its file version if not specified)
    /// </summary>
    internal const string AssemblyInformationalVersion = "20.0.4+22ca55739f";

    /// <summary>
    /// The <c>Version</c> of the assembly
    /// </summary>
    internal const string AssemblyVersion = "20.0.0.0";

    /// <summary>
    /// The <c>FileVersion</c> of the assembly
    /// </summary>
    internal const string AssemblyFileVersion = "20.0.4.8906";

    /// <summary>
    /// The "configuration" (typically "debug" or "release") of this assembly.
    /// </summary>
    internal const string AssemblyConfiguration = "Release";

    /// <summary>
    /// The public key (in hex) for a strong-named assembly.
    /// </summary>
    internal const string PublicKey = "00240000048000009400000006020000002400005253413100040000010001001160c7a0f907c400c5392975b66d2f3752fb82625d5674d386b83896d4d4ae8d0ef8319ef391fbb3466de0058ad2f361b8f5cb8a32ecb4e908bece5c519387552cedd2ca0250e36b59c6d6dc3dc260ca73a7e27c3add4ae22d5abaa562225d7ba34d427e8f3f52928a46a674deb0208eca7d379aa22712355b91a55a5ce521d2";

    /// <summary>
    /// The public key token (in hex) for a strong-named assembly.
    /// </summary>
    internal const string PublicKeyToken = "96bf224d23c43e59";

    /// <summary>
    /// The root namespace for resource manifests.
    /// </summary>
    internal const string RootNamespace = "System.IO.Abstractions";

    /// <summary>
    /// Whether the build was on a pre-release/non-public-release branch or commit.
    /// </summary>
    internal const bool IsPrerelease = false;

    /// <summary>
    /// Whether the build was on a public release branch or commit.
    /// </summary>
    internal const bool IsPublicRelease = true;
}
