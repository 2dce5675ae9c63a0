/*
 * Writes files by filling a hidden temporary file beside the destination, flushing it to disk,
 * then swapping it onto the destination with File.Replace or File.Move. Write and WriteAsync give
 * the caller a stream, and WriteToPath gives a path to APIs that open the file themselves. Publish
 * and EnsureReplaceable run through WithLockRetry, which retries only the IOExceptions that
 * OutputFaults.IsLocked accepts. Each writer deletes its temporary in a finally block.
 */
using System.IO;

namespace PhantomCanvas.Application.Services;

/// <summary>Durable atomic replacement for user output files and project/autosave writes.</summary>
public static class AtomicFile
{
    /// <summary>
    /// Attempts 0 to 7 may retry, so there are nine tries in all, with about one second of waiting,
    /// before a lock error propagates.
    /// </summary>
    private const int LockRetries = 8;
    private static readonly TimeSpan LockRetryDelay = TimeSpan.FromMilliseconds(125);

    public static void Write(string path, Action<Stream> write)
    {
        ArgumentException.ThrowIfNullOrWhiteSpace(path);
        ArgumentNullException.ThrowIfNull(write);
        string destination = Path.GetFullPath(path);
        // The temporary sits in the destination's directory so the final replace or move stays in
        // one place. A name looks like ".out.png.<32 hex digits>.tmp", and the GUID keeps
        // concurrent writers apart.
        string temporary = Path.Combine(Path.GetDirectoryName(destination)!, $".{Path.GetFileName(destination)}.{Guid.NewGuid():N}.tmp");
        try
        {
            // CreateNew throws rather than overwrite a file that already has this name.
            using (FileStream stream = new(temporary, FileMode.CreateNew, FileAccess.Write, FileShare.None))
            {
                write(stream);
                // Forces buffered data onto the device before publishing, so the destination is
                // only swapped for fully written content.
                stream.Flush(flushToDisk: true);
            }
            // After a successful publish the temporary no longer exists at its path, so the
            // finally block only cleans up after a failure.
            Publish(temporary, destination);
        }
        finally { DeleteQuietly(temporary); }
    }

    /// <summary>Use for encoder APIs that require a native path; suffix keeps that API's container choice correct.</summary>
    public static void WriteToPath(string path, string suffix, Action<string> write)
    {
        ArgumentException.ThrowIfNullOrWhiteSpace(path);
        ArgumentNullException.ThrowIfNull(write);
        string destination = Path.GetFullPath(path);
        // The suffix goes after ".tmp" so the encoder sees the extension it keys on, such as
        // ".tmp.mp4".
        string temporary = Path.Combine(Path.GetDirectoryName(destination)!, $".{Path.GetFileName(destination)}.{Guid.NewGuid():N}.tmp{suffix}");
        try
        {
            write(temporary);
            // Reopens the encoder's output only to flush it to disk. FileMode.Open throws if the
            // encoder wrote no file.
            using (FileStream stream = new(temporary, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                stream.Flush(flushToDisk: true);
            Publish(temporary, destination);
        }
        finally { DeleteQuietly(temporary); }
    }

    public static async Task WriteAsync(string path, Func<Stream, Task> write)
    {
        ArgumentException.ThrowIfNullOrWhiteSpace(path);
        ArgumentNullException.ThrowIfNull(write);
        string destination = Path.GetFullPath(path);
        string temporary = Path.Combine(Path.GetDirectoryName(destination)!, $".{Path.GetFileName(destination)}.{Guid.NewGuid():N}.tmp");
        try
        {
            using (FileStream stream = new(temporary, FileMode.CreateNew, FileAccess.Write, FileShare.None))
            {
                await write(stream);
                stream.Flush(flushToDisk: true);
            }
            Publish(temporary, destination);
        }
        finally { DeleteQuietly(temporary); }
    }

    public static void EnsureReplaceable(IEnumerable<string> paths)
    {
        foreach (string path in paths)
        {
            // Paths that do not exist are skipped because there is nothing to replace, while a
            // locked existing file gets the same retries as Publish.
            if (File.Exists(path))
                WithLockRetry(() =>
                {
                    // This write probe fails now rather than after a long encode/render.
                    using FileStream _ = new(path, FileMode.Open, FileAccess.ReadWrite, FileShare.Read | FileShare.Write | FileShare.Delete);
                });
        }
    }

    /// <summary>Moves a finished temporary file onto the destination, retrying while it is locked.</summary>
    public static void Publish(string temporary, string destination)
    {
        WithLockRetry(() =>
        {
            // With a null backup name, Replace swaps the new content over an existing destination;
            // Move is used when there is none.
            if (File.Exists(destination)) File.Replace(temporary, destination, null);
            else File.Move(temporary, destination);
        });
    }

    private static void WithLockRetry(Action action)
    {
        for (int attempt = 0; ; attempt++)
        {
            // Through the exception filter, non-lock IOExceptions, the lock error on the last
            // attempt and every other exception type propagate unchanged.
            try { action(); return; }
            catch (IOException exception) when (attempt < LockRetries && OutputFaults.IsLocked(exception))
            { System.Threading.Thread.Sleep(LockRetryDelay); }
        }
    }

    private static void DeleteQuietly(string path)
    {
        // Cleanup errors are swallowed so they cannot mask an exception thrown in the caller's try
        // block.
        try { if (File.Exists(path)) File.Delete(path); }
        catch (IOException) { }
        catch (UnauthorizedAccessException) { }
    }
}
