/*
 * Turns output exceptions into user-facing messages and detects lock and full-disk errors by
 * HResult anywhere in the inner-exception chain. Describe first unwraps single-item aggregates and
 * reflection wrappers, then checks disk-full before lock. After those it falls back to known
 * exception types and finally to the exception's own message.
 */
using System.Reflection;

namespace PhantomCanvas.Application.Services;

/// <summary>Classifies recoverable output faults without inspecting exception text.</summary>
public static class OutputFaults
{
    // ERROR_SHARING_VIOLATION and ERROR_LOCK_VIOLATION wrapped with the
    // Win32 facility (0x80070000 | code).
    private const int SharingViolation = unchecked((int)0x80070020);
    private const int LockViolation = unchecked((int)0x80070021);
    private const int DiskFull = unchecked((int)0x80070070), HandleDiskFull = unchecked((int)0x80070027);

    public static bool IsLocked(Exception ex) => Find(ex, SharingViolation, LockViolation);
    public static bool IsDiskFull(Exception ex) => Find(ex, DiskFull, HandleDiskFull);

    public static string Describe(Exception ex, bool existingKept = true)
    {
        // When existingKept is true, the note is appended to every reason, including the fallback
        // message.
        string note = existingKept ? " Any existing file there was left unchanged." : "";
        ex = Root(ex);
        string reason = IsDiskFull(ex) ? "There is not enough free space on the drive. Free some space or choose another drive."
            : IsLocked(ex) ? "The file is open in another program. Close it there, or choose another name, and try again."
            : ex switch
            {
                UnauthorizedAccessException => "Windows denied access. The file may be read-only, or the folder may need administrator rights.",
                DirectoryNotFoundException => "The folder no longer exists (or its drive was disconnected).",
                PathTooLongException => "The file path is too long. Choose a shorter folder or name.",
                DriveNotFoundException => "The drive is not available.",
                _ => ex.Message
            };
        return reason + note;
    }

    private static Exception Root(Exception ex)
    {
        // Unwrapping stops at an AggregateException holding several inner exceptions, since it has
        // no single cause.
        while (ex.InnerException != null && ex is AggregateException { InnerExceptions.Count: 1 } or TargetInvocationException)
            ex = ex.InnerException;
        return ex;
    }

    private static bool Find(Exception ex, int a, int b)
    {
        // The walk starts at the exception itself and follows every InnerException link.
        for (; ex != null; ex = ex.InnerException)
            if (ex.HResult == a || ex.HResult == b) return true;
        return false;
    }
}
