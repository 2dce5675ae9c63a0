/*
 * Keeps a linear undo list of document snapshots. Each Record serializes the document, or takes
 * the text it is given, then hashes it with SHA-256, gzips it and stores it with the selection,
 * active layer and timeline time. _index marks the current entry. Undo and Redo decompress a
 * neighbouring entry into a new Document and move _index. Recording after an undo discards the
 * redo tail, and the oldest entries are trimmed to bound both count and compressed size.
 */
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text;
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

/// <summary>Content-fingerprinted, memory-bounded undo/redo. No-op edits produce no entries.</summary>
public sealed class DocumentHistory
{
    private sealed record Entry(byte[] Data, string Fingerprint, string Label, Guid[] Selection, Guid? ActiveLayer, float Time);

    /// <summary>
    /// 101 entries allow the current state plus 100 undo steps.
    /// </summary>
    private const int MaximumEntries = 101;
    /// <summary>
    /// Only the compressed Data lengths count toward this bound.
    /// </summary>
    private const long MaximumBytes = 128L * 1024 * 1024;
    private readonly List<Entry> _entries = [];
    /// <summary>
    /// -1 means empty; Reset leaves it at 0, and CanUndo needs at least 1.
    /// </summary>
    private int _index = -1;

    public bool CanUndo => _index > 0;
    public bool CanRedo => _index < _entries.Count - 1;
    /// <summary>
    /// The undo label names the current entry because undoing reverts that entry's change; the redo
    /// label names the next entry.
    /// </summary>
    public string UndoLabel => CanUndo ? "Undo " + _entries[_index].Label : "Undo";
    public string RedoLabel => CanRedo ? "Redo " + _entries[_index + 1].Label : "Redo";
    public IReadOnlyList<string> Labels => _entries.Select(e => e.Label).ToArray();
    public int Position => _index;

    public void Reset(Document document)
    {
        _entries.Clear();
        _index = -1;
        Record(document, "Initial state");
    }

    public bool Record(Document document, string label, string? serializedContent = null)
    {
        byte[] plain = Encoding.UTF8.GetBytes(serializedContent ?? PersistenceService.SerializeProject(document, false));
        string fingerprint = Convert.ToHexString(SHA256.HashData(plain));
        // Identical content only refreshes the view state of the current entry and returns false,
        // so no entry is added and the redo tail is kept.
        if (_index >= 0 && _entries[_index].Fingerprint == fingerprint)
        {
            _entries[_index] = _entries[_index] with
            {
                Selection = document.SelectedNodes.ToArray(),
                ActiveLayer = document.ActiveLayerId,
                Time = document.Timeline.CurrentTime
            };
            return false;
        }

        using MemoryStream compressed = new();
        // The gzip stream is disposed before ToArray so its final block reaches the buffer;
        // leaveOpen keeps the buffer readable.
        using (GZipStream gzip = new(compressed, CompressionLevel.Fastest, leaveOpen: true)) gzip.Write(plain);
        if (CanRedo) _entries.RemoveRange(_index + 1, _entries.Count - _index - 1);
        _entries.Add(new(compressed.ToArray(), fingerprint, label, document.SelectedNodes.ToArray(), document.ActiveLayerId, document.Timeline.CurrentTime));
        _index = _entries.Count - 1;

        // Drop the oldest states once the entry count or compressed size exceeds its bound.
        long total = _entries.Sum(e => e.Data.Length);
        // At least two entries always remain, even if they exceed the byte bound, so undo keeps a
        // target. Example: 102 entries at _index 101 lose one, leaving 101 at _index 100.
        while (_entries.Count > 2 && (_entries.Count > MaximumEntries || total > MaximumBytes))
        {
            total -= _entries[0].Data.Length;
            _entries.RemoveAt(0);
            _index--;
        }
        return true;
    }

    public Document Undo(Document current) => Restore(current, _index - 1);
    public Document Redo(Document current) => Restore(current, _index + 1);

    private Document Restore(Document current, int index)
    {
        // An out-of-range index returns the same instance and leaves _index alone, so Undo at the
        // first entry does nothing.
        if (index < 0 || index >= _entries.Count) return current;
        Entry entry = _entries[index];
        using MemoryStream input = new(entry.Data);
        using GZipStream gzip = new(input, CompressionMode.Decompress);
        using StreamReader reader = new(gzip, Encoding.UTF8);
        Document restored = PersistenceService.DeserializeProject(reader.ReadToEnd());
        // File path, viewport offset and zoom come from the live document, so undo neither moves
        // the view nor changes the file path.
        restored.FilePath = current.FilePath;
        restored.ViewportOffset = current.ViewportOffset;
        restored.ViewportZoom = current.ViewportZoom;
        // The stored time is clamped to the restored duration; a time of 4 with a restored
        // Duration of 3 becomes 3.
        restored.Timeline.CurrentTime = Math.Clamp(entry.Time, 0f, restored.Timeline.Duration);
        restored.ActiveLayerId = entry.ActiveLayer;
        foreach (Guid id in entry.Selection)
            if (restored.FindNode(id) is not null) restored.SelectedNodes.Add(id);
        // The restored document is always marked dirty, even when it matches what was last saved.
        restored.IsDirty = true;
        // _index moves only after deserialization succeeds, so a throw leaves the position
        // unchanged.
        _index = index;
        return restored;
    }
}
