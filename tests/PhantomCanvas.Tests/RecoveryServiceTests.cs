/*
 * Checks that RecoveryService keeps a saved copy hidden and unrecoverable while the instance that
 * wrote it is alive. Once that instance is disposed, a second instance over the same directory
 * lists the copy and turns it back into an unsaved document. The two instances model a running
 * session and the next one.
 */
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;
using Xunit;

namespace PhantomCanvas.Tests;

public sealed class RecoveryServiceTests : IDisposable
{
    /// <summary>
    /// Each test object gets its own fresh directory, so copies from other tests never show up in
    /// FindRecoverableProjects; Dispose deletes it with its contents.
    /// </summary>
    private readonly string _dir = Directory.CreateTempSubdirectory("pc-recovery-").FullName;

    public void Dispose() => Directory.Delete(_dir, recursive: true);

    [Fact]
    public async Task A_copy_is_recoverable_only_once_its_session_has_ended()
    {
        var doc = new Document { FilePath = "/projects/art.pcanvas.json" };
        var circle = new CircleNode();
        doc.Layers[0].AddNode(circle);
        var running = new RecoveryService(_dir);
        using var next = new RecoveryService(_dir);

        await running.SaveAsync(doc);
        string copy = Assert.Single(Directory.GetFiles(_dir, "*.pcanvas.json"));
        Assert.Empty(next.FindRecoverableProjects());
        // While the writer is alive, Recover refuses the copy with IOException rather than
        // returning a document.
        Assert.Throws<IOException>(() => next.Recover(copy));

        running.Dispose();
        Assert.Equal([copy], next.FindRecoverableProjects());
        var recovered = next.Recover(copy);
        Assert.NotNull(recovered.FindNode(circle.Id));
        // The recovered document drops its file path and is marked dirty.
        Assert.Null(recovered.FilePath);
        Assert.True(recovered.IsDirty);

        next.RemoveRecoveredFile(copy);
        Assert.False(File.Exists(copy));
        // A path outside the recovery directory is refused with ArgumentException, even though it
        // carries the recovery extension.
        Assert.Throws<ArgumentException>(() => next.Recover(Path.Combine(Path.GetTempPath(), "elsewhere.pcanvas.json")));
    }
}
