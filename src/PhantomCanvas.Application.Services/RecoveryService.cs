using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

/// <summary>
/// Keeps an independent copy of the current user document. It never owns or
/// replaces the file chosen by the user; every save is written atomically.
/// </summary>
public sealed class RecoveryService : IDisposable
{
    private readonly string _directory;
    private readonly string _path;
    private readonly string _leasePath;
    private readonly FileStream _lease;
    private readonly SemaphoreSlim _writes = new(1, 1);
    private string? _lastContent;
    private bool _disposed;

    public string DirectoryPath => _directory;

    public RecoveryService(string? directory = null)
    {
        _directory = Path.TrimEndingDirectorySeparator(Path.GetFullPath(directory ?? Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Phantom Canvas", "Recovery")));
        Directory.CreateDirectory(_directory);
        string session = Guid.NewGuid().ToString("N");
        _path = Path.Combine(_directory, session + ".pcanvas.json");
        _leasePath = Path.Combine(_directory, session + ".lock");
        // The exclusive lease is created before any other process can see this
        // session's recovery file. Releasing it marks a clean shutdown.
        _lease = new FileStream(_leasePath, FileMode.CreateNew, FileAccess.ReadWrite,
            FileShare.None);
    }

    /// <summary>Lists only crash remnants. Files protected by a live session
    /// lease belong to another Phantom Canvas instance and are not recoverable
    /// from this instance.</summary>
    public IReadOnlyList<string> FindRecoverableProjects() =>
        Directory.EnumerateFiles(_directory, "*.pcanvas.json")
            .Where(path => path != _path && !SessionIsRunning(path))
            .OrderByDescending(File.GetLastWriteTimeUtc)
            .ToArray();

    private static bool SessionIsRunning(string path)
    {
        // A single open-mode probe of the lease is the authority: available
        // means crashed, unavailable means another process currently owns the
        // exclusive lease.
        string lease = path[..^".pcanvas.json".Length] + ".lock";
        if (!File.Exists(lease)) return false;
        try
        {
            using FileStream probe = new(lease, FileMode.Open, FileAccess.ReadWrite,
                FileShare.None);
            return false;
        }
        catch (IOException) { return true; }
        catch (UnauthorizedAccessException) { return true; }
    }

    public Task SaveAsync(Document document)
    {
        ObjectDisposedException.ThrowIf(_disposed, this);
        string content = PersistenceService.SerializeProject(document, validate: true);
        if (Encoding.UTF8.GetByteCount(content) > PersistenceService.MaximumProjectBytes)
            throw new InvalidDataException("This recovery project exceeds the 64 MB project size limit.");
        return SaveContentAsync(content);
    }

    private async Task SaveContentAsync(string content)
    {
        await _writes.WaitAsync().ConfigureAwait(false);
        try
        {
            if (content == _lastContent) return;
            byte[] bytes = Encoding.UTF8.GetBytes(content);
            await Task.Run(() => AtomicFile.WriteAsync(_path, async stream =>
                await stream.WriteAsync(bytes))).ConfigureAwait(false);
            _lastContent = content;
        }
        finally
        {
            _writes.Release();
        }
    }

    /// <summary>Loads an inert copy. The returned document has no FilePath.</summary>
    public Document Recover(string path)
    {
        EnsureRecoveryPath(path);
        if (SessionIsRunning(path))
            throw new IOException("This recovery copy belongs to a running session.");
        Document recovered = new PersistenceService().LoadProject(path);
        recovered.FilePath = null;
        recovered.IsDirty = true;
        return recovered;
    }

    public void RemoveRecoveredFile(string path)
    {
        EnsureRecoveryPath(path);
        if (!SessionIsRunning(path)) File.Delete(path);
    }

    private void EnsureRecoveryPath(string path)
    {
        if (!string.Equals(Path.GetDirectoryName(Path.GetFullPath(path)), _directory,
                StringComparison.OrdinalIgnoreCase) ||
            !path.EndsWith(".pcanvas.json",
                StringComparison.OrdinalIgnoreCase))
            throw new ArgumentException("Not a recovery file.", nameof(path));
    }

    public void Clear()
    {
        _writes.Wait();
        try
        {
            File.Delete(_path);
            _lastContent = null;
        }
        finally
        {
            _writes.Release();
        }
    }

    public async Task ClearAsync()
    {
        await _writes.WaitAsync().ConfigureAwait(false);
        try
        {
            File.Delete(_path);
            _lastContent = null;
        }
        finally
        {
            _writes.Release();
        }
    }

    public void Dispose()
    {
        if (_disposed) return;
        _disposed = true;
        _lease.Dispose();
        File.Delete(_leasePath);
    }
}
