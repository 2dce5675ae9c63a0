// Stand-in for the licensing client library and the licence server it talks to; neither can be
// had. The server is never reached: the status stays "not licensed" and activate, check and
// deactivate all fail. No key, setting or date passes it.
namespace Pixonix.Licensing;

public enum LicenseState
{
    NotActivated,
    Active,
    GraceOffline,
    RevokedOrDeactivated,
}

public sealed class LicenseOptions
{
    public string ServerUrl { get; set; }
    public string PublicKey { get; set; }
    public IList<int> ProductIds { get; set; }
    public string AppId { get; set; }
    public string AppVersion { get; set; }
}

public sealed class LicenseStatus
{
    public bool IsLicensed { get; init; }
    public LicenseState State { get; init; }
    public string Message { get; init; } = "";
    public string LicenseKey { get; init; } = "";
    public string MaskedKey { get; init; } = "";
    public string Tier { get; init; }
    public int SeatsUsed { get; init; }
    public int SeatsTotal { get; init; }
    public DateTimeOffset? ExpiresAt { get; init; }
}

public sealed class LicenseResult
{
    public bool Success { get; init; }
    public string Message { get; init; } = "";
}

public sealed class LicenseClient
{
    private const string Unreachable = "The licence server can't be reached.";

    // The options name the server; as that server is never reached, they are not kept.
    public LicenseClient(LicenseOptions options)
    {
    }

    public LicenseStatus Status { get; } = new()
    {
        IsLicensed = false,
        State = LicenseState.NotActivated,
        Message = "This computer has no active licence. " + Unreachable,
    };

    public Task<LicenseStatus> StartupCheckAsync(CancellationToken cancellationToken = default) =>
        Task.FromResult(Status);

    public Task<LicenseResult> ActivateAsync(string key) => Refuse();

    public Task<LicenseResult> ValidateAsync() => Refuse();

    public Task<LicenseResult> DeactivateAsync() => Refuse();

    private static Task<LicenseResult> Refuse() =>
        Task.FromResult(new LicenseResult { Success = false, Message = Unreachable });
}
