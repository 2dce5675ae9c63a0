/*
 * Keeps one mutable Document together with its undo history, its last save point (held as
 * serialized text) and a revision counter. Edits are opened with BeginEdit and closed by disposing
 * the returned DocumentEdit tokens, innermost first. When the outermost token closes, the session
 * either records the new serialized state as one history entry or rebuilds the document from the
 * snapshot taken when the edit opened. Reset, MarkSaved, Undo and Redo throw while an edit is
 * open. Listeners learn of changes through DocumentReplaced, HistoryChanged and ContentCommitted.
 */
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

public sealed class DocumentSession
{
    private readonly DocumentHistory _history = new();
    /// <summary>
    /// Null means there is no save point, so HasUnsavedChanges reports true for any state.
    /// </summary>
    private string? _savedContent;
    /// <summary>
    /// The _before* fields are captured only by the outermost BeginEdit and are read by Rollback.
    /// </summary>
    private string _beforeContent = "";
    private string _currentContent = "";
    private Guid[] _beforeSelection = Array.Empty<Guid>();
    private Guid? _beforeLayer;
    private float _beforeTime;
    private string _label = "Edit";
    /// <summary>
    /// Number of edit tokens still open; nested BeginEdit calls raise it and EndEdit lowers it.
    /// </summary>
    private int _depth;
    /// <summary>
    /// Sticky for the whole gesture: one inner cancel makes the outermost close roll back.
    /// </summary>
    private bool _cancelled;

    public DocumentSession(Document document, bool saved = true)
    {
        // Also assigned inside the constructor so the non-nullable property is set before Reset
        // runs.
        Document = document;
        Reset(document, saved);
    }

    public Document Document { get; private set; }

    public bool HasActiveEdit => _depth > 0;

    public bool CanUndo => _history.CanUndo;

    public bool CanRedo => _history.CanRedo;

    public string? UndoLabel => _history.UndoLabel;

    public string? RedoLabel => _history.RedoLabel;

    public IReadOnlyList<string> HistoryLabels => _history.Labels;

    public int HistoryPosition => _history.Position;

    public long Revision { get; private set; }

    public event Action? DocumentReplaced;

    public event Action? HistoryChanged;

    public event Action? ContentCommitted;

    /// <summary>
    /// Compares the mutable document, not only its file path, with the last
    /// accepted save point. This also covers edits made while an edit is
    /// still open.
    /// </summary>
    public bool HasUnsavedChanges()
    {
        return _savedContent == null || Serialize() != _savedContent;
    }

    /// <summary>
    /// Starts a coherent document generation. History entry zero always mirrors
    /// the supplied document.
    /// </summary>
    public void Reset(Document document, bool saved = true)
    {
        EnsureIdle();
        ArgumentNullException.ThrowIfNull(document);

        // Serializing before any field is assigned means an exception here leaves the previous
        // document and history untouched.
        var content = PersistenceService.SerializeProject(document, true);
        Document = document;
        _savedContent = saved ? content : null;
        _currentContent = content;
        Document.IsDirty = !saved;
        _history.Reset(document);
        Revision++;

        DocumentReplaced?.Invoke();
        HistoryChanged?.Invoke();
    }

    /// <summary>
    /// Starts a recoverable gesture. Nested calls are combined into one history
    /// entry. Commit changes after a successful mutation; otherwise the edit
    /// restores the exact before snapshot and leaves state version unchanged.
    /// </summary>
    public DocumentEdit BeginEdit(string label)
    {
        if (_depth == 0)
        {
            // Flushes changes made outside any edit into their own "Edit" entry, so they are not
            // merged into this gesture's entry.
            Checkpoint();
            // Right after the checkpoint, _currentContent matches the latest history state, so it
            // serves as the rollback snapshot.
            _beforeContent = _currentContent;
            _beforeSelection = Document.SelectedNodes.ToArray();
            _beforeLayer = Document.ActiveLayerId;
            _beforeTime = Document.Timeline.CurrentTime;
            _label = label;
            _cancelled = false;
        }

        // The first call returns depth 1 and a nested call returns 2. They must close as 2, then
        // 1.
        return new DocumentEdit(this, ++_depth);
    }

    /// <summary>
    /// Records changes made since the last record as one history entry.
    /// Does nothing while an edit is open.
    /// </summary>
    public void Checkpoint(string label = "Edit")
    {
        if (HasActiveEdit) return;

        PublishChanges(RecordChanges(label));
    }

    private bool RecordChanges(string label)
    {
        _currentContent = PersistenceService.SerializeProject(Document, true);
        // Record reports whether the content differs from the current entry. Only then are layers
        // invalidated and Revision raised.
        var changed = _history.Record(Document, label, _currentContent);
        // Dirty is recomputed against the save point even when nothing new was recorded.
        Document.IsDirty = _savedContent == null || _currentContent != _savedContent;
        if (changed)
        {
            Invalidate();
            Revision++;
        }

        return changed;
    }

    private void PublishChanges(bool changed)
    {
        // HistoryChanged always fires. ContentCommitted fires only when a new entry was recorded.
        HistoryChanged?.Invoke();
        if (changed)
        {
            ContentCommitted?.Invoke();
        }
    }

    public void MarkSaved()
    {
        EnsureIdle();
        // Recording first makes _currentContent reflect the latest document before it becomes the
        // save point.
        Checkpoint();
        _savedContent = _currentContent;
        Document.IsDirty = false;
        HistoryChanged?.Invoke();
    }

    public void Undo()
    {
        EnsureIdle();
        // Pending changes become an entry first, so Undo steps back over them instead of dropping
        // them.
        Checkpoint();
        if (!_history.CanUndo) return;
        Restore(_history.Undo(Document));
    }

    public void Redo()
    {
        EnsureIdle();
        Checkpoint();
        if (!_history.CanRedo) return;
        Restore(_history.Redo(Document));
    }

    private void Restore(Document document)
    {
        Document = document;
        // The restored document must not continue playback or previewing.
        Document.Timeline.IsPlaying = false;
        Document.Timeline.IsPreviewing = false;
        // Undo or redo may land exactly on the saved state, so dirty is recomputed instead of
        // being set.
        UpdateDirtyState();
        Invalidate();
        Revision++;

        DocumentReplaced?.Invoke();
        HistoryChanged?.Invoke();
        ContentCommitted?.Invoke();
    }

    internal void EndEdit(int depth, bool committed)
    {
        if (_depth != depth)
        {
            throw new InvalidOperationException("Document edits must close in reverse order.");
        }

        // Closing depth 2 uncommitted and then depth 1 committed still rolls back.
        _cancelled |= !committed;
        // Only the outermost close records or rolls back.
        if (--_depth > 0) return;

        bool changed;
        try
        {
            if (_cancelled)
            {
                Rollback();
                return;
            }

            changed = RecordChanges(_label);
        }
        catch
        {
            // A failed record restores the before snapshot before the exception propagates.
            Rollback();
            throw;
        }
        finally
        {
            // Runs on the rollback return as well, so no stale snapshot survives the gesture.
            _beforeContent = "";
        }

        PublishChanges(changed);
    }

    private void Rollback()
    {
        var changed = true;
        // If serialization throws, changed stays true and the snapshot is restored anyway.
        try { changed = Serialize() != _beforeContent; }
        catch { }
        if (changed)
        {
            var restored = PersistenceService.DeserializeProject(_beforeContent);
            // File path and viewport are taken from the live document, so a cancel does not move
            // the view.
            restored.FilePath = Document.FilePath;
            restored.ViewportOffset = Document.ViewportOffset;
            restored.ViewportZoom = Document.ViewportZoom;
            // For example, a saved time of 12 with a restored duration of 10 becomes 10.
            restored.Timeline.CurrentTime = Math.Clamp(_beforeTime, 0, restored.Timeline.Duration);
            restored.ActiveLayerId = _beforeLayer;
            foreach (var selected in _beforeSelection)
            {
                // Only selections whose nodes still exist in the restored document are kept.
                if (restored.FindNode(selected) != null) restored.SelectedNodes.Add(selected);
            }

            Document = restored;
            Invalidate();
        }

        UpdateDirtyState();
        if (changed)
        {
            // Fires only when Document was replaced with a new object.
            DocumentReplaced?.Invoke();
        }

        HistoryChanged?.Invoke();
    }

    private string Serialize()
    {
        return PersistenceService.SerializeProject(Document, false);
    }

    private void UpdateDirtyState()
    {
        Document.IsDirty = HasUnsavedChanges();
    }

    private void Invalidate()
    {
        // Marks geometry and every layer as touched after the content is replaced.
        Document.TouchGeometry();
        foreach (var layer in Document.Layers)
        {
            layer.Touch();
        }
    }

    private void EnsureIdle()
    {
        if (HasActiveEdit)
        {
            throw new InvalidOperationException("Finish or cancel the current edit first.");
        }
    }
}

/// <summary>
/// Scoped command token. Dispose without Commit is safe and reversible, making
/// direct drag handlers simple even when they exit from several paths.
/// </summary>
public sealed class DocumentEdit : IDisposable
{
    private readonly int _depth;
    private DocumentSession _session;
    private bool _committed;

    internal DocumentEdit(DocumentSession session, int depth)
    {
        _session = session;
        _depth = depth;
    }

    public void Commit()
    {
        // Only sets a flag. The outcome is decided when the token is disposed.
        _committed = true;
    }

    public void Dispose()
    {
        // After the first Dispose the session reference is cleared, so later calls do nothing.
        if (_session == null) return;

        var session = _session;
        _session = null!;
        session.EndEdit(_depth, _committed);
    }
}
